' Shows web pages and generated media previews in a WPF grid. The grid hosts either a WebView2
' passed in by the caller or, when PreviewControl.HTML5Supported is false, a classic WebBrowser
' created here. Before a WebView2 without a CoreWebView2 can be used, a Shared
' CoreWebView2Environment is rebuilt with its user data folder under the system temp path. The URI
' is then opened directly, or a small HTML page wrapping the media is written to a Shared temp
' folder and opened by file URI after a blank page. Dispose detaches the hosted control and
' disposes a WebView2 only when NavigateToPDF created it.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.Threading
Imports System.IO

''' <summary>
''' Every navigation method is an Async Sub, so callers cannot await it and a preview may still be
''' loading when the call returns.
''' </summary>
Public Class WPFBrowser
    Implements IDisposable

    ''' <summary>
    ''' Set by the first Dispose(Boolean) call, so later calls do nothing.
    ''' </summary>
    Dim disposedValue As Boolean
    ''' <summary>
    ''' Used only on the non-HTML5 path; stays Nothing when a WebView2 is hosted.
    ''' </summary>
    Private moWB As WebBrowser = Nothing
    ''' <summary>
    ''' Normally supplied by the constructor's caller; NavigateToPDF replaces it with a new control
    ''' if reading its CoreWebView2 throws.
    ''' </summary>
    Private moWBHTML5 As WebView2 = Nothing
    ''' <summary>
    ''' True only after NavigateToPDF created its own WebView2; Dispose disposes the WebView2 only
    ''' in that case and leaves a caller-supplied control to its owner.
    ''' </summary>
    Private mbOwnsHTML5 As Boolean = False
    ''' <summary>
    ''' Shared across all instances; each time a control without a CoreWebView2 is initialised while
    ''' this is set, its user data folder is handed off for deletion and a fresh environment
    ''' replaces it.
    ''' </summary>
    Private Shared moEnvironment As CoreWebView2Environment

    ''' <summary>
    ''' Shared folder for generated preview pages; empty until BrowserTempPath first runs.
    ''' </summary>
    Private Shared msBrowserTempFolder As String = String.Empty
    Private Shared ReadOnly Property BrowserTempPath() As String
        Get
            ' On later calls the cached folder is recreated if it has been removed from disk, so
            ' preview writes do not fail for a missing directory.
            If Not String.IsNullOrEmpty(msBrowserTempFolder) Then
                If Not IO.Directory.Exists(msBrowserTempFolder) Then IO.Directory.CreateDirectory(msBrowserTempFolder)
                Return msBrowserTempFolder
            Else
                ' On the first call the folder comes from Globals.CreateATempFolder(False) and is
                ' cached for every instance.
                msBrowserTempFolder = Globals.CreateATempFolder(False)
                Return msBrowserTempFolder
            End If
        End Get
    End Property

    ''' <summary>
    ''' The passed WebView2 is hosted as it is; this class does not create or dispose it unless
    ''' NavigateToPDF replaces it.
    ''' </summary>
    Public Sub New(ByVal oWBHTML5 As WebView2)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        If PreviewControl.HTML5Supported Then
            moWBHTML5 = oWBHTML5
            Try
                ' A failed add, for example because WPF finds the control already has a parent, is
                ' ignored, but moWBHTML5 is still kept, so navigation calls still target it.
                Me.BrowserGrid.Children.Add(moWBHTML5)
            Catch ex As Exception

            End Try
        Else
            ' Without HTML5 support a WebBrowser is created, added to the grid and owned by this
            ' instance.
            Dim oWB As New WebBrowser
            Me.BrowserGrid.Children.Add(oWB)
            moWB = oWB
        End If

    End Sub


    Public Sub Navigate(ByVal sURL As String)
        Dim oUri As Uri = Nothing
        ' New Uri(String) accepts only absolute URIs, so relative text such as "page.html", an
        ' empty string or Nothing throws here and is silently ignored.
        Try
            oUri = New Uri(sURL)
        Catch ex As Exception

        End Try
        ' Only a parsed URI reaches the Uri overload; for invalid input nothing is navigated.
        If oUri IsNot Nothing Then Me.Navigate(oUri)
    End Sub

    ''' <summary>
    ''' Only the disposing=True path releases anything, since both hosted controls are managed
    ''' objects.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Picks the branch with the same HTML5Supported test the constructor used to
                ' decide which control to host.
                If PreviewControl.HTML5Supported Then
                    If moWBHTML5 IsNot Nothing Then
                        ' Removal errors are ignored so that the remaining cleanup still runs.
                        Try
                            ' The WebView2 is detached from the grid here; it is disposed only
                            ' when this class created it.
                            Me.BrowserGrid.Children.Remove(moWBHTML5)
                        Catch ex As Exception

                        End Try
                        Try
                            ' A caller-supplied WebView2 is only detached and stays usable by its
                            ' owner.
                            If mbOwnsHTML5 Then moWBHTML5.Dispose()
                        Catch ex As Exception

                        End Try
                        ' Cleared so a second pass or a later navigation call finds no control.
                        moWBHTML5 = Nothing
                    End If
                Else
                    If moWB IsNot Nothing Then
                        Try
                            Me.BrowserGrid.Children.Remove(moWB)
                        Catch ex As Exception

                        End Try
                        If moWB IsNot Nothing Then
                            ' Before disposal the WebBrowser is moved off its content. When the
                            ' hosted document's type name is IAcroAXDocShim, the document is asked
                            ' to load another file name. Otherwise the browser navigates to
                            ' about:blank.
                            If moWB.Document IsNot Nothing Then
                                If TypeName(moWB.Document) = "IAcroAXDocShim" Then
                                    Try
                                        ' Errors from this late-bound call are ignored.
                                        moWB.Document.LoadFile("xxxdoesnotexist.pdf")
                                    Catch ex As Exception

                                    End Try
                                Else
                                    moWB.Navigate("about:blank")
                                End If
                            End If
                        End If
                    End If
                    Try
                        ' Exceptions from Dispose are ignored so disposedValue is still set below.
                        If moWB IsNot Nothing Then moWB.Dispose()
                    Catch ex As Exception

                    End Try
                    moWB = Nothing
                End If
            End If

            ' Set even when disposing is False, so a later explicit Dispose would do nothing.
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        ' Tells the garbage collector that no finalizer call is needed after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub

    'Generating an HTML page with the image as a source ensures the page is drawn to fit the size of the preview control
    Public Async Sub NavigateToImage(ByVal sString As String, ByVal blocal As Boolean)
        ' Only the WebView2 path can show media previews; with a classic WebBrowser the call does
        ' nothing.
        If moWBHTML5 Is Nothing Then Exit Sub
        Try
            ' HtmlEncode keeps the source inside the quoted src attribute. A path containing a
            ' double quote becomes &quot; and "&" becomes &amp;, which the browser decodes back
            ' when it reads the attribute. Max-width and max-height of 100% shrink large images to
            ' the view without enlarging small ones.
            Dim sPreviewContent As String = "<html><body width=""100%""><img src=""" & System.Net.WebUtility.HtmlEncode(sString) & """ style=""max-width:100%; max-height:100%""></body></html>"

            ' Initialisation runs only for a control that has no CoreWebView2 yet; an initialised
            ' control keeps its existing environment.
            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    ' The old environment's user data folder is captured and passed to
                    ' GarlaZo.NetworkSecurity.DirectoryDelete on a separate STA thread, so the UI
                    ' thread does not wait for that call.
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    ' Cleared so the next block always builds a fresh environment.
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    ' The folder name is the current tick count, a decimal number of
                    ' 100-nanosecond intervals, so each new environment gets its own folder under
                    ' the user's temp path.
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    ' The new environment uses this temp directory as its user data folder, and no
                    ' creation options are given.
                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    ' If initialisation fails, the error is ignored and CoreWebView2 stays
                    ' Nothing. The Navigate call below then throws, and the outer Try ends the
                    ' method with nothing shown.
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            If moWBHTML5 IsNot Nothing Then
                ' The name has one-second resolution. Two previews in the same second get the same
                ' file name, which is why an existing file is deleted first.
                Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                ' The old page is replaced by a blank one before its file may be deleted or
                ' overwritten below.
                moWBHTML5.CoreWebView2.Navigate("about:blank")

                ' Attributes are reset to Normal so a read-only file can be deleted. If deletion
                ' still fails, the method stops and leaves the blank page displayed.
                If System.IO.File.Exists(sFileName) Then
                    Try
                        System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                        System.IO.File.Delete(sFileName)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If
                Try
                    ' If writing fails, the method stops with the blank page shown.
                    System.IO.File.WriteAllText(sFileName, sPreviewContent)
                Catch ex As Exception
                    Exit Sub
                End Try
                'may not be needed now as code above changed rather than using Application.DoEvents()
                Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(1), System.Windows.Threading.DispatcherPriority.Render)

                moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
            End If
        Catch ex As Exception

        End Try

    End Sub

    'Generating an HTML page with the audio as a source ensures the page is drawn to fit the size of the preview control
    Public Async Sub NavigateToAudio(ByVal sString As String, ByVal blocal As Boolean)
        ' Same flow as NavigateToImage, but the page holds an audio element with the browser's
        ' built-in controls and no sizing styles.
        If moWBHTML5 Is Nothing Then Exit Sub
        Try
            Dim sPreviewContent As String = "<html><body><audio src=""" & System.Net.WebUtility.HtmlEncode(sString) & """ controls></audio></body></html>"

            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            If moWBHTML5 IsNot Nothing Then
                ' All preview methods share BrowserTempPath and this second-resolution naming. An
                ' audio page written in the same second as an image page therefore overwrites it
                ' once the blank page is shown.
                Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                moWBHTML5.CoreWebView2.Navigate("about:blank")

                If System.IO.File.Exists(sFileName) Then
                    Try
                        System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                        System.IO.File.Delete(sFileName)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If
                Try
                    System.IO.File.WriteAllText(sFileName, sPreviewContent)
                Catch ex As Exception
                    Exit Sub
                End Try
                'may not be needed now as code above changed rather than using Application.DoEvents()
                Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(1), System.Windows.Threading.DispatcherPriority.Render)

                moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
            End If
        Catch ex As Exception

        End Try

    End Sub

    'Generating an HTML page with the mp4 file as a source ensures the page is drawn to fit the size of the preview control
    Public Async Sub NavigateToMP4(ByVal sString As String, ByVal blocal As Boolean)
        ' Only the page differs from NavigateToImage: a video element with one source typed
        ' video/mp4.
        If moWBHTML5 Is Nothing Then Exit Sub
        Try
            ' A max-width of 150% lets the video grow wider than the view, while a max-height of
            ' 100% caps its height to the view.
            Dim sPreviewContent As String = "<html><body><video style=""max-width:150%; max-height:100%"" controls><source src=""" & System.Net.WebUtility.HtmlEncode(sString) & """ type=""video/mp4""></video></body></html>"

            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            If moWBHTML5 IsNot Nothing Then
                Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                moWBHTML5.CoreWebView2.Navigate("about:blank")

                If System.IO.File.Exists(sFileName) Then
                    Try
                        System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                        System.IO.File.Delete(sFileName)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If
                Try
                    System.IO.File.WriteAllText(sFileName, sPreviewContent)
                Catch ex As Exception
                    Exit Sub
                End Try
                'may not be needed now as code above changed rather than using Application.DoEvents()
                Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(1), System.Windows.Threading.DispatcherPriority.Render)

                moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
            End If
        Catch ex As Exception

        End Try

    End Sub

    'Generating an HTML page with the OGG file as a source ensures the page is drawn to fit the size of the preview control
    Public Async Sub NavigateToOGG(ByVal sString As String, ByVal blocal As Boolean)
        ' Identical to NavigateToMP4, except that the source is typed video/ogg.
        If moWBHTML5 Is Nothing Then Exit Sub
        Try
            Dim sPreviewContent As String = "<html><body><video style=""max-width:150%; max-height:100%"" controls><source src=""" & System.Net.WebUtility.HtmlEncode(sString) & """ type=""video/ogg""></video></body></html>"

            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            If moWBHTML5 IsNot Nothing Then
                Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                moWBHTML5.CoreWebView2.Navigate("about:blank")

                If System.IO.File.Exists(sFileName) Then
                    Try
                        System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                        System.IO.File.Delete(sFileName)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If
                Try
                    System.IO.File.WriteAllText(sFileName, sPreviewContent)
                Catch ex As Exception
                    Exit Sub
                End Try
                'may not be needed now as code above changed rather than using Application.DoEvents()
                Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(1), System.Windows.Threading.DispatcherPriority.Render)

                moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other preview methods, this one can replace an unusable WebView2 with a new one
    ''' it then owns, and it uses blocal to choose longer waits for non-local sources.
    ''' </summary>
    Public Async Sub NavigateToPDF(ByVal sString As String, ByVal blocal As Boolean)
        If moWBHTML5 Is Nothing Then Exit Sub
        ' The zoom factor is appended to the source before encoding. With sString "a.pdf" and an
        ' HTML5ZoomFactor of 150, the object's data becomes "a.pdf#zoom=150".
        Try
            'Generating an HTML page with the PDF file as a source; the body fills the view port and the object is stretched to its full height
            Dim sPreviewContent As String = "<!DOCTYPE html><html style=""overflow-y:hidden""><body style=""height:100vh; width:100vw; margin:0px""><object data=""" & System.Net.WebUtility.HtmlEncode(sString & "#zoom=" & PreviewControl.HTML5ZoomFactor.ToString) & """ height=""100%"" width=""100%"" style=""min-height:100vh; margin-bottom:50px"" type=""application/pdf""></object></body></html>"

            Try
                ' Reading CoreWebView2 serves only as a probe; if the getter throws, the control
                ' is treated as unusable.
                Dim oCheck = moWBHTML5.CoreWebView2
            Catch ex As Exception
                Try
                    ' The grid's first child is removed as the current WebView2. A new WebView2
                    ' takes its place, is marked as owned so Dispose will dispose it, and is
                    ' probed once more; errors here are ignored.
                    Me.BrowserGrid.Children.RemoveAt(0)
                    moWBHTML5 = New WebView2
                    mbOwnsHTML5 = True
                    Me.BrowserGrid.Children.Add(moWBHTML5)
                    Dim oCheck = moWBHTML5.CoreWebView2
                Catch ex2 As Exception

                End Try
            End Try

            ' A freshly created control has no CoreWebView2, so it goes through environment
            ' creation, which also hands off the previous environment's folder.
            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            If moWBHTML5 IsNot Nothing Then
                ' For a non-local source, the page is blanked and a 30 ms Render-priority wait
                ' runs before the file name is built, with another after the file is written. A
                ' local source gets only the 1 ms wait used by the other previews.
                If Not blocal Then
                    moWBHTML5.CoreWebView2.Navigate("about:blank")
                    Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(30), System.Windows.Threading.DispatcherPriority.Render)

                    Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                    moWBHTML5.CoreWebView2.Navigate("about:blank")

                    If System.IO.File.Exists(sFileName) Then
                        Try
                            System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                            System.IO.File.Delete(sFileName)
                        Catch ex As Exception
                            Exit Sub
                        End Try
                    End If
                    Try
                        System.IO.File.WriteAllText(sFileName, sPreviewContent)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(30), System.Windows.Threading.DispatcherPriority.Render)

                    moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
                Else
                    ' Local sources follow the same delete-then-write sequence as the other
                    ' preview methods.
                    Dim sFileName As String = System.IO.Path.Combine(BrowserTempPath, "preview" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".html")
                    moWBHTML5.CoreWebView2.Navigate("about:blank")

                    If System.IO.File.Exists(sFileName) Then
                        Try
                            System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                            System.IO.File.Delete(sFileName)
                        Catch ex As Exception
                            Exit Sub
                        End Try
                    End If
                    Try
                        System.IO.File.WriteAllText(sFileName, sPreviewContent)
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(1), System.Windows.Threading.DispatcherPriority.Render)

                    moWBHTML5.CoreWebView2.Navigate(New Uri(sFileName).AbsoluteUri)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' No HTML page is built here: the URI goes straight to CoreWebView2, or to the WebBrowser when
    ''' no WebView2 is hosted.
    ''' </summary>
    Public Async Sub Navigate(oURI As Uri)
        If moWBHTML5 IsNot Nothing Then
            ' Same lazy environment setup as the preview methods; here it is not inside a Try, so
            ' errors from directory or environment creation are not caught in this method.
            If moWBHTML5.CoreWebView2 Is Nothing Then
                'Creating and loading an environment with a user folder so temp data is stored in the temp folder not in the application executing folder
                If moEnvironment IsNot Nothing Then
                    Dim sOldTempDir As String = moEnvironment.UserDataFolder
                    Dim oThread As New Thread(Sub() GarlaZo.NetworkSecurity.DirectoryDelete(sOldTempDir, True, True))
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    moEnvironment = Nothing
                End If

                If moEnvironment Is Nothing Then
                    Dim sTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), DateTime.Now.Ticks.ToString)

                    If (Not System.IO.Directory.Exists(sTempDir)) Then
                        System.IO.Directory.CreateDirectory(sTempDir)
                    End If

                    Dim oCoreWebView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync("", sTempDir, Nothing)
                    moEnvironment = oCoreWebView2Environment
                End If

                Try
                    Await moWBHTML5.EnsureCoreWebView2Async(moEnvironment)
                Catch ex As Exception

                End Try
            End If

            Try
                If moWBHTML5 IsNot Nothing Then
                    ' AbsoluteUri gives the escaped absolute form. If initialisation failed,
                    ' CoreWebView2 is Nothing and the resulting exception is ignored.
                    moWBHTML5.CoreWebView2.Navigate(oURI.AbsoluteUri)
                End If
            Catch ex As Exception

            End Try
        Else
            ' Classic path: the Uri is passed unchanged to WebBrowser.Navigate, with no
            ' environment setup.
            If moWB IsNot Nothing Then
                moWB.Navigate(oURI)
            End If
        End If

    End Sub

End Class
