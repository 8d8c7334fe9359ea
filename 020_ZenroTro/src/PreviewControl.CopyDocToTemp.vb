' Copies the document selected for preview into its local preview path on a dedicated background
' thread, then hands off to a UI timer that displays it. The file also relays PDF zoom settings,
' stops media playback, recovers from dispatcher crashes and detects HTML5 support.
' mdtPreviewThreadTimer_Tick takes a PreviewThread from the timer's Tag, records the thread and
' its PreviewValues in the shared PreviewValues.ThreadPreviewDataSet, and starts it. CopyDocToTemp
' runs on that thread, looks up its own entry, and keeps asking the dispatcher whether it is still
' current, quitting the moment it is not. On success it stores the source in msPreviewOriginal and
' starts the preview timer; on failure it clears the preview fields and shows an empty document.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Aspose.Zip
Imports GarlaZo
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.Windows.Media.Imaging

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    ''' <summary>
    ''' Dispatcher the copy thread uses for every read of the shared thread table and every change
    ''' to visual elements. It is declared WithEvents so that moDispatcher_UnhandledException can
    ''' intercept crashes raised on it.
    ''' </summary>
    Private WithEvents moDispatcher As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' One-shot timer whose Tag carries the PreviewThread to launch. Its Tick handler stops and
    ''' disposes it, then sets the field to Nothing.
    ''' </summary>
    Private WithEvents mdtPreviewThreadTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer; when it fires it disposes itself and clears NetworkSecurity.FastCopyThread.
    ''' </summary>
    Private WithEvents mtEnoughAlready As System.Windows.Forms.Timer

    ''' <summary>
    ''' Thread most recently started by mdtPreviewThreadTimer_Tick.
    ''' </summary>
    Private moCopyDocThread As System.Threading.Thread


    ''' <summary>
    ''' Runs on the copy thread, never on the UI thread, so all UI work goes through
    ''' moDispatcher.Invoke. A non-zero mnTrackReference copies by track reference and version;
    ''' otherwise a non-empty msPreviewSource is copied by path. For example, with track reference 0
    ''' and msPreviewSource equal to msPreviewDoc, no copy or check is made and the method goes
    ''' straight to StartPreviewTimer. A zero track reference with an empty source does the same.
    ''' </summary>
    Private Sub CopyDocToTemp()
        Dim bIsCurrent As Boolean
        Dim oPreviewValues As PreviewValues = Nothing
        Dim oCurrentThread As Thread = Thread.CurrentThread
        Dim bFileExists As Boolean
        Try
            ' The lookup is keyed by this thread. If it fails, the swallowed exception leaves
            ' oPreviewValues as Nothing and the method does nothing at all.
            oPreviewValues = PreviewValues.ThreadPreviewDataSet(oCurrentThread)
        Catch
        End Try
        If oPreviewValues IsNot Nothing Then
            Try
                If oPreviewValues.mnTrackReference <> 0 Then
                    bIsCurrent = False
                    ' Each currency check compares this thread with the mtThread of the entry
                    ' stored under this thread's key, reading the table on the dispatcher. Invoke
                    ' is synchronous, so the captured bIsCurrent holds the answer once it returns.
                    ' Resetting it to False first stops an earlier True from carrying over.
                    moDispatcher.Invoke(New Action(Sub()
                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                   End Sub), DispatcherPriority.Normal)
                    If bIsCurrent = True Then
                        ' The not-found and timed-out overlays are hidden only while this thread
                        ' is still current, so a superseded copy never changes the display of a
                        ' newer request.
                        moDispatcher.Invoke(New Action(Sub()
                                                           gNotFound.Visibility = Visibility.Collapsed
                                                       End Sub), DispatcherPriority.Render)
                        moDispatcher.Invoke(New Action(Sub()
                                                           gTimedOut.Visibility = Visibility.Collapsed
                                                       End Sub), DispatcherPriority.Render)
                    End If
                    Try
                        ' Makes sure the target folder and its parent exist. Failures are
                        ' swallowed; the later existence and length checks decide the outcome.
                        If Directory.Exists(Path.GetDirectoryName(oPreviewValues.msPreviewDoc)) = False Then
                            If Directory.Exists(Path.GetDirectoryName(Path.GetDirectoryName(oPreviewValues.msPreviewDoc))) = False Then
                                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetDirectoryName(oPreviewValues.msPreviewDoc)))
                            End If
                            Directory.CreateDirectory(Path.GetDirectoryName(oPreviewValues.msPreviewDoc))
                        End If
                        If NetworkSecurity.UseAzureBlobStorage = True Then
                        End If
                    Catch
                    End Try
                    Try
                        ' Any old copy is deleted so that a stale file is never shown as fresh. If
                        ' the delete throws, bFileExists stays True, the copy is skipped and the
                        ' existing file goes on to verification.
                        bFileExists = NetworkSecurity.FileExists(oPreviewValues.msPreviewDoc)
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = False Then
                            Exit Sub
                        End If
                        If bFileExists = True Then
                            Try
                                DeleteFileHard(oPreviewValues.msPreviewDoc)
                                bFileExists = False
                            Catch
                            End Try
                        End If
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = False Then
                            Exit Sub
                        End If
                        If bFileExists = False Then
                            If Directory.Exists(Path.GetDirectoryName(oPreviewValues.msPreviewDoc)) = False Then
                                Try
                                    Directory.CreateDirectory(Path.GetDirectoryName(oPreviewValues.msPreviewDoc))
                                Catch ex As Exception
                                End Try
                            End If
                            bIsCurrent = False
                            moDispatcher.Invoke(New Action(Sub()
                                                               bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                           End Sub), DispatcherPriority.Normal)
                            If bIsCurrent = False Then
                                Exit Sub
                            End If
                            ' The stopwatch handlers are attached only for the duration of the
                            ' copy and detached in Finally. Without the removal, each preview
                            ' would add another subscription to the NetworkSecurity events.
                            FastChecks.Timeout = 5000
                            AddHandler NetworkSecurity.StartStopwatch, AddressOf StartStopwatch
                            AddHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf GetStopwatchMilliseconds
                            Try
                                ' Copies the document identified by track reference and version
                                ' into msPreviewDoc, with the five-second FastChecks timeout set
                                ' just above.
                                If FastChecks.FastFileCopy(oPreviewValues.mnTrackReference, oPreviewValues.mnVersion, oPreviewValues.msPreviewDoc) = True AndAlso oPreviewValues.msType.ToLower = "oft" Then
                                End If
                            Finally
                                RemoveHandler NetworkSecurity.StartStopwatch, AddressOf StartStopwatch
                                RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf GetStopwatchMilliseconds
                            End Try
                        End If
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = False Then
                            Exit Sub
                        End If
                    Catch
                    End Try
                    bIsCurrent = False
                    moDispatcher.Invoke(New Action(Sub()
                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                   End Sub), DispatcherPriority.Normal)
                    If bIsCurrent = False Then
                        Exit Sub
                    End If
                    ' Verification step: a file that exists but has length 0 is treated the same
                    ' as a missing file.
                    If bIsCurrent = True Then
                        bFileExists = False
                        bFileExists = NetworkSecurity.FileExists(oPreviewValues.msPreviewDoc)
                        If bFileExists = True Then
                            If NetworkSecurity.FileLength(oPreviewValues.msPreviewDoc) = 0 Then
                                bFileExists = False
                            End If
                        End If
                    End If
                    If bFileExists = True Then
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = False Then
                            Exit Sub
                        End If
                        ' Polls TryFileAccess every 50 ms for up to 1000 ms, so a file that stays
                        ' locked gets about twenty attempts before it is treated as missing.
                        Dim bFileAccess As Boolean = False
                        Dim nPreviewTimerStart As Long = DateTime.Now.Ticks
                        Do Until bFileAccess = True Or TimeSpan.FromTicks(DateTime.Now.Ticks - nPreviewTimerStart).TotalMilliseconds >= 1000
                            bFileAccess = NetworkSecurity.TryFileAccess(oPreviewValues.msPreviewDoc)
                            If bFileAccess = False Then
                                Thread.Sleep(50)
                            End If
                        Loop
                        If bFileAccess = False Then
                            bFileExists = False
                        End If
                    End If
                    ' Failure path: clears the fields describing the current preview, shows the
                    ' empty document on the dispatcher and removes this thread's entry from the
                    ' shared table.
                    If bFileExists = False Then
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = False Then
                            Exit Sub
                        End If
                        If bIsCurrent = True Then
                            msPreviewIMDocID = String.Empty
                            msPreviewDocName = String.Empty
                            msPreviewDocType = String.Empty
                            mnPreviewTrackReference = 0
                            ' A source of "about:blank" clears the preview without raising the
                            ' not-found and timed-out overlays.
                            If oPreviewValues.msPreviewSource <> "about:blank" Then
                                moDispatcher.Invoke(New Action(Sub()
                                                                   gNotFound.Visibility = Visibility.Visible
                                                               End Sub), DispatcherPriority.Render)
                                moDispatcher.Invoke(New Action(Sub()
                                                                   gTimedOut.Visibility = Visibility.Visible
                                                               End Sub), DispatcherPriority.Render)
                            End If
                            moDispatcher.Invoke(New Action(Sub()
                                                               PreviewEmptyDoc()
                                                           End Sub), DispatcherPriority.Render)
                            Try
                                If oPreviewValues IsNot Nothing Then
                                    PreviewValues.ThreadPreviewDataSet.Remove(oCurrentThread)
                                End If
                            Catch
                            End Try
                        End If
                        Exit Sub
                    End If
                Else
                    ' Track reference 0: the document is copied from the msPreviewSource path, but
                    ' only when a source is given.
                    If String.IsNullOrEmpty(oPreviewValues.msPreviewSource) = False Then
                        bIsCurrent = False
                        moDispatcher.Invoke(New Action(Sub()
                                                           bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                       End Sub), DispatcherPriority.Normal)
                        If bIsCurrent = True Then
                            moDispatcher.Invoke(New Action(Sub()
                                                               gNotFound.Visibility = Visibility.Collapsed
                                                           End Sub), DispatcherPriority.Render)
                            moDispatcher.Invoke(New Action(Sub()
                                                               gTimedOut.Visibility = Visibility.Collapsed
                                                           End Sub), DispatcherPriority.Render)
                            ' When source and target are the same path nothing is copied or
                            ' verified, and the existing file is previewed directly.
                            If oPreviewValues.msPreviewSource <> oPreviewValues.msPreviewDoc Then
                                Try
                                    bFileExists = NetworkSecurity.FileExists(oPreviewValues.msPreviewDoc)
                                    bIsCurrent = False
                                    moDispatcher.Invoke(New Action(Sub()
                                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                                   End Sub), DispatcherPriority.Normal)
                                    If bIsCurrent = False Then
                                        Exit Sub
                                    End If
                                    If bFileExists = True Then
                                        Try
                                            DeleteFileHard(oPreviewValues.msPreviewDoc)
                                            bFileExists = False
                                        Catch
                                        End Try
                                    End If
                                    bIsCurrent = False
                                    moDispatcher.Invoke(New Action(Sub()
                                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                                   End Sub), DispatcherPriority.Normal)
                                    If bIsCurrent = False Then
                                        Exit Sub
                                    End If
                                    If bFileExists = False Then
                                        If Directory.Exists(Path.GetDirectoryName(oPreviewValues.msPreviewDoc)) = False Then
                                            Try
                                                Directory.CreateDirectory(Path.GetDirectoryName(oPreviewValues.msPreviewDoc))
                                            Catch
                                            End Try
                                        End If
                                        ' Same timeout and temporary stopwatch subscription as in
                                        ' the track-reference branch, here wrapped around a
                                        ' path-to-path copy.
                                        FastChecks.Timeout = 5000
                                        AddHandler NetworkSecurity.StartStopwatch, AddressOf StartStopwatch
                                        AddHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf GetStopwatchMilliseconds
                                        Try
                                            FastChecks.FastFileCopy(oPreviewValues.msPreviewSource, oPreviewValues.msPreviewDoc)
                                        Finally
                                            RemoveHandler NetworkSecurity.StartStopwatch, AddressOf StartStopwatch
                                            RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf GetStopwatchMilliseconds
                                        End Try
                                    End If
                                    bIsCurrent = False
                                    moDispatcher.Invoke(New Action(Sub()
                                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                                   End Sub), DispatcherPriority.Normal)
                                    If bIsCurrent = False Then
                                        Exit Sub
                                    End If
                                Catch
                                End Try
                                bIsCurrent = False
                                moDispatcher.Invoke(New Action(Sub()
                                                                   bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                               End Sub), DispatcherPriority.Normal)
                                If bIsCurrent = False Then
                                    Exit Sub
                                End If
                                ' Same verification as the track-reference branch: the file must
                                ' exist and be non-empty.
                                If bIsCurrent = True Then
                                    bFileExists = False
                                    bFileExists = NetworkSecurity.FileExists(oPreviewValues.msPreviewDoc)
                                    If bFileExists = True Then
                                        If NetworkSecurity.FileLength(oPreviewValues.msPreviewDoc) = 0 Then
                                            bFileExists = False
                                        End If
                                    End If
                                End If
                                If bFileExists = True Then
                                    bIsCurrent = False
                                    moDispatcher.Invoke(New Action(Sub()
                                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                                   End Sub), DispatcherPriority.Normal)
                                    If bIsCurrent = False Then
                                        Exit Sub
                                    End If
                                    ' Same locked-file polling as above: a 50 ms pause between
                                    ' attempts, giving up after one second.
                                    Dim bFileAccess As Boolean = False
                                    Dim nPreviewTimerStart As Long = DateTime.Now.Ticks
                                    Do Until bFileAccess = True Or TimeSpan.FromTicks(DateTime.Now.Ticks - nPreviewTimerStart).TotalMilliseconds >= 1000
                                        bFileAccess = NetworkSecurity.TryFileAccess(oPreviewValues.msPreviewDoc)
                                        If bFileAccess = False Then
                                            Thread.Sleep(50)
                                        End If
                                    Loop
                                    If bFileAccess = False Then
                                        bFileExists = False
                                    End If
                                End If
                                ' Failure path of the source-path branch, matching the
                                ' track-reference failure handling.
                                If bFileExists = False Then
                                    bIsCurrent = False
                                    moDispatcher.Invoke(New Action(Sub()
                                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                                   End Sub), DispatcherPriority.Normal)
                                    If bIsCurrent = False Then
                                        Exit Sub
                                    End If
                                    If bIsCurrent = True Then
                                        msPreviewIMDocID = String.Empty
                                        msPreviewDocName = String.Empty
                                        msPreviewDocType = String.Empty
                                        mnPreviewTrackReference = 0
                                        If oPreviewValues.msPreviewSource <> "about:blank" Then
                                            moDispatcher.Invoke(New Action(Sub()
                                                                               gNotFound.Visibility = Visibility.Visible
                                                                           End Sub), DispatcherPriority.Render)
                                            moDispatcher.Invoke(New Action(Sub()
                                                                               gTimedOut.Visibility = Visibility.Visible
                                                                           End Sub), DispatcherPriority.Render)

                                        End If
                                        moDispatcher.Invoke(New Action(Sub()
                                                                           PreviewEmptyDoc()
                                                                       End Sub), DispatcherPriority.Render)
                                        Try
                                            If oPreviewValues IsNot Nothing Then
                                                PreviewValues.ThreadPreviewDataSet.Remove(oCurrentThread)
                                            End If
                                        Catch
                                        End Try
                                    End If

                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A thread abort only removes this thread's entry and exits, without touching the
                ' UI.
                If TypeOf ex Is ThreadAbortException Then
                    Try
                        If oPreviewValues IsNot Nothing Then
                            PreviewValues.ThreadPreviewDataSet.Remove(oCurrentThread)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End If
                bIsCurrent = False
                ' When the dispatcher is shutting down or shut down, no Invoke is attempted; the
                ' thread counts as not current and exits quietly.
                If moDispatcher.HasShutdownStarted = True Then
                    bIsCurrent = False
                ElseIf moDispatcher.HasShutdownFinished = True Then
                    bIsCurrent = False
                Else
                    moDispatcher.Invoke(New Action(Sub()
                                                       bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                                   End Sub), DispatcherPriority.Normal)
                End If
                If bIsCurrent = False Then
                    Exit Sub
                End If
                ' Other errors on a current thread clear the preview fields and show the empty
                ' document, but unlike the not-found path they raise no overlays.
                If bIsCurrent = True Then
                    msPreviewIMDocID = String.Empty
                    msPreviewDocName = String.Empty
                    msPreviewDocType = String.Empty
                    mnPreviewTrackReference = 0
                    moDispatcher.Invoke(New Action(Sub()
                                                       PreviewEmptyDoc()
                                                   End Sub), DispatcherPriority.Render)
                    Try
                        If oPreviewValues IsNot Nothing Then
                            PreviewValues.ThreadPreviewDataSet.Remove(oCurrentThread)
                        End If
                    Catch
                    End Try
                End If
                Exit Sub
            End Try
            ' Success path: msPreviewOriginal records the source and StartPreviewTimer runs on the
            ' dispatcher, but only while this thread is still current.
            Try
                bIsCurrent = False
                moDispatcher.Invoke(New Action(Sub()
                                                   bIsCurrent = oCurrentThread Is PreviewValues.ThreadPreviewDataSet.Item(oCurrentThread).mtThread
                                               End Sub), DispatcherPriority.Normal)
                If bIsCurrent = False Then
                    Exit Sub
                End If
                If bIsCurrent = True Then
                    msPreviewOriginal = oPreviewValues.msPreviewSource
                    moDispatcher.Invoke(New Action(Sub()
                                                       StartPreviewTimer()
                                                   End Sub), DispatcherPriority.Render)
                End If
            Catch
            End Try
            ' Removes this thread's entry once the preview has been handed off.
            Try
                If oPreviewValues IsNot Nothing Then
                    PreviewValues.ThreadPreviewDataSet.Remove(oCurrentThread)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets the ByRef flag True only when both references point to the same thread object; it
    ''' starts False, so any other outcome leaves it False.
    ''' </summary>
    Private Sub IsThreadCurrent(oActiveThread As System.Threading.Thread, oCurrentThread As System.Threading.Thread, ByRef bIsCurrent As Boolean)
        bIsCurrent = False
        Try
            If oActiveThread Is oCurrentThread Then
                bIsCurrent = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the display by calling PreviewFile with empty strings and track reference 0. It
    ''' touches UI state, which is why CopyDocToTemp runs it through moDispatcher.
    ''' </summary>
    Private Sub PreviewEmptyDoc()
        PreviewFile(String.Empty, String.Empty, String.Empty, String.Empty, 0)
    End Sub

    ''' <summary>
    ''' Replaces any running preview timer with a new 200 ms one. The flag starts True, so with no
    ''' AmIVisible handler the timer always starts. StartPreviewTimer reads the flag back after
    ''' raising the event, so a handler that sets it False stops the new timer from being created.
    ''' </summary>
    Private Sub StartPreviewTimer()
        If mdtPreviewTimer IsNot Nothing Then
            mdtPreviewTimer.Stop()
            mdtPreviewTimer.Dispose()
            mdtPreviewTimer = Nothing
        End If
        Dim bForceClose As Boolean = True
        RaiseEvent AmIVisible(bForceClose)
        If bForceClose = True Then
            mdtPreviewTimer = New System.Windows.Forms.Timer()
            mdtPreviewTimer.Interval = 200
            mdtPreviewTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Raised by StartPreviewTimer with a Boolean it reads back afterwards to decide whether to
    ''' start the preview timer.
    ''' </summary>
    Public Event AmIVisible As AmIVisibleEventHandler

    ''' <summary>
    ''' Relayed unchanged from the PDF viewer's ZoomSettingChanged event.
    ''' </summary>
    Public Event PDFZoomSettingChanged As PDFZoomSettingChangedEventHandler

    Private Sub oEvlavelViewer_ZoomSettingChanged() Handles oEvlavelViewer.ZoomSettingChanged
        RaiseEvent PDFZoomSettingChanged()
    End Sub

    ''' <summary>
    ''' Passes straight through to the PDF viewer's FitToWidth setting.
    ''' </summary>
    Public Property PDFFitToWidth As Boolean
        Set(value As Boolean)
            oEvlavelViewer.FitToWidth = value
        End Set
        Get
            Return oEvlavelViewer.FitToWidth
        End Get
    End Property

    ''' <summary>
    ''' The getter returns 0 while fit-to-width is on, so callers can read 0 as "fit to width"
    ''' rather than an actual zoom factor. The setter writes through unchanged.
    ''' </summary>
    Public Property PDFZoomFactor As Double
        Set(value As Double)
            oEvlavelViewer.ZoomFactor = value
        End Set
        Get
            If oEvlavelViewer.FitToWidth = True Then
                Return 0
            Else
                Return oEvlavelViewer.ZoomFactor
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fires once: the timer disposes itself before clearing NetworkSecurity.FastCopyThread.
    ''' </summary>
    Private Sub mtEnoughAlready_Tick(sender As Object, e As EventArgs) Handles mtEnoughAlready.Tick
        If mtEnoughAlready IsNot Nothing Then
            mtEnoughAlready.Stop()
            mtEnoughAlready.Dispose()
            mtEnoughAlready = Nothing
        End If
        NetworkSecurity.FastCopyThread = Nothing
    End Sub

    ''' <summary>
    ''' Stops playback only if a player exists and is playing. StopPlaying is queued on the thread
    ''' pool so its sleeps and polling never block the UI thread.
    ''' </summary>
    Private Sub StopMM(sender As Object, e As RoutedEventArgs)
        If vlcPlayer.SourceProvider.MediaPlayer IsNot Nothing AndAlso vlcPlayer.SourceProvider.MediaPlayer.IsPlaying = True Then
            ThreadPool.QueueUserWorkItem(Sub() StopPlaying())
        End If
    End Sub

    ''' <summary>
    ''' Stops the player, polls IsPlaying every 100 ms until it reports False, then resets the media
    ''' with short pauses on either side. Each step has its own Try, so a failure in one still lets
    ''' the following steps run.
    ''' </summary>
    Private Sub StopPlaying()
        Try
            vlcPlayer.SourceProvider.MediaPlayer.Stop()
        Catch ex As Exception
        End Try
        Try
            Do Until vlcPlayer.SourceProvider.MediaPlayer.IsPlaying = False
                Thread.Sleep(100)
            Loop
        Catch
        End Try
        Thread.Sleep(100)
        Try
            vlcPlayer.SourceProvider.MediaPlayer.ResetMedia()
        Catch ex As Exception
        End Try
        Thread.Sleep(100)
    End Sub

    ''' <summary>
    ''' One-shot launcher: takes the PreviewThread from Tag, disposes the timer, registers thread
    ''' and data in the shared table, then starts the thread. Registration must come before Start,
    ''' because CopyDocToTemp's first act is to look up its own entry.
    ''' </summary>
    Private Sub mdtPreviewThreadTimer_Tick(sender As Object, e As EventArgs) Handles mdtPreviewThreadTimer.Tick
        Dim oThreadData As PreviewThread = Nothing
        If mdtPreviewThreadTimer IsNot Nothing Then
            Try
                oThreadData = TryCast(mdtPreviewThreadTimer.Tag, PreviewThread)
            Catch
            End Try
            Try
                mdtPreviewThreadTimer.Stop()
            Catch
            End Try
            Try
                mdtPreviewThreadTimer.Dispose()
            Catch
            End Try
            mdtPreviewThreadTimer = Nothing
            If oThreadData IsNot Nothing Then
                moCopyDocThread = oThreadData.oThread
                Try
                    ' If Add throws, the thread is never started and PreviewValues.oCurrentThread
                    ' keeps its previous value.
                    PreviewValues.ThreadPreviewDataSet.Add(moCopyDocThread, oThreadData.oThreadData)
                Catch ex As Exception
                    Exit Sub
                End Try
                PreviewValues.oCurrentThread = moCopyDocThread
                ' The apartment state can only be set before Start, so this line must stay above
                ' it.
                moCopyDocThread.SetApartmentState(ApartmentState.STA)
                moCopyDocThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recovers from selected dispatcher crashes. For the given HResult from PresentationCore or
    ''' PresentationFramework, it drops every WPFBrowser child, shows a fallback view and marks the
    ''' exception handled. Exceptions from the WebView2 core library, or whose stack trace names a
    ''' specific report viewer type, are also marked handled. Everything else is left unhandled.
    ''' </summary>
    Private Sub moDispatcher_UnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles moDispatcher.UnhandledException
        If e IsNot Nothing AndAlso e.Exception IsNot Nothing Then
            If e.Exception.HResult = -2146233079 AndAlso (e.Exception.Source = "PresentationCore" Or e.Exception.Source = "PresentationFramework") Then
                Try
                    ' Walks the children from last to first so that RemoveAt never shifts an index
                    ' not yet visited. With three children, nCtr takes the values 2, 1 and 0.
                    Dim nCtr As Int32 = gPreview.Children.Count
                    Do Until nCtr <= 0
                        nCtr -= 1
                        Dim oWebBrowser As WPFBrowser = Nothing
                        Try
                            oWebBrowser = TryCast(gPreview.Children.Item(nCtr), WPFBrowser)
                            If oWebBrowser IsNot Nothing Then
                                gPreview.Children.RemoveAt(nCtr)
                                oWebBrowser.Dispose()
                            End If
                        Catch ex As Exception
                        End Try
                    Loop

                Catch ex As Exception
                End Try
                gPreviewNotPossible.Visibility = Visibility.Visible
                Try
                    ' The fallback shows the file itself for .jpg, .jpeg, .png and .bmp. Any other
                    ' extension, or an error while loading the image, shows the extracted text
                    ' with a warning.
                    Dim sExtension As String = Path.GetExtension(msPreviewDoc).ToLower
                    If sExtension = ".jpg" OrElse sExtension = ".png" OrElse sExtension = ".jpeg" OrElse sExtension = ".bmp" Then
                        rpvImage.Source = New BitmapImage(New Uri(msPreviewDoc))
                        rpvImage.Visibility = Visibility.Visible
                        rpvText.Visibility = Visibility.Collapsed
                        rpvWarning.Visibility = Visibility.Collapsed
                    Else
                        rpvImage.Visibility = Visibility.Collapsed
                        rpvText.Visibility = Visibility.Visible
                        rpvWarning.Visibility = Visibility.Visible
                    End If
                Catch ex As Exception
                    rpvImage.Visibility = Visibility.Collapsed
                    rpvText.Visibility = Visibility.Visible
                    rpvWarning.Visibility = Visibility.Visible
                End Try
                Try
                    ' A null or blank extraction result, or an exception, is replaced by a fixed
                    ' message so the fallback text box is never left empty.
                    rpvText.Text = NetworkSecurity.FileText(msPreviewDoc, False)
                    If String.IsNullOrEmpty(rpvText.Text.Trim) Then
                        rpvText.Text = "(We could not extract any raw text from this file)"
                    End If
                Catch
                    rpvText.Text = "(We could not extract any raw text from this file)"
                End Try
                If e.Exception.Source = "PresentationFramework" Then
                    ' A PresentationFramework failure sets mnLegacyPreviewer to 2 for later
                    ' previews; a PresentationCore failure leaves it unchanged.
                    mnLegacyPreviewer = 2
                End If
                ' Marking the exception handled keeps the dispatcher running after the fallback
                ' view is shown.
                e.Handled = True
            Else
                If Not String.IsNullOrEmpty(e.Exception.Source) Then

                    Select Case e.Exception.Source
                        Case "Microsoft.Web.WebView2.Core"
                            e.Handled = True
                            Exit Sub
                    End Select

                End If
                If e.Exception.StackTrace.IndexOf("CrystalDecisions.CrystalReports.ViewerObjectModel.TotallerTreeNodes") > -1 Then
                    e.Handled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the non-short-circuit And, so the HTML5Supported getter runs on every read, including
    ''' its one-time probe while the cache is 0.
    ''' </summary>
    Private ReadOnly Property MyHTML5Supported As Boolean
        Get
            Return HTML5Supported And mbMustUseXPSViewer = False And XPSPreviewer = False
        End Get
    End Property

    ''' <summary>
    ''' Tri-state cache in mnHTML5Support: 0 means not yet checked, 1 means unsupported and 2 means
    ''' supported. The setter forces 1 or 2 directly. In the getter, LegacyPreviewer forces 1 on
    ''' every read, overriding even a value set earlier.
    ''' </summary>
    Public Shared Property HTML5Supported As Boolean
        Set(value As Boolean)
            If value = True Then
                mnHTML5Support = 2
            Else
                mnHTML5Support = 1
            End If
        End Set
        Get
            If LegacyPreviewer = True Then
                mnHTML5Support = 1
            End If
            If mnHTML5Support = 0 Then
                Try
                    If (System.Reflection.Assembly.GetExecutingAssembly.GetName().ProcessorArchitecture = System.Reflection.ProcessorArchitecture.MSIL) Then
                        If Environment.Is64BitProcess Then
                            ' x64
                        Else
                            ' x86
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Probes only while the cache is still 0; once 1 or 2 is stored, the registry and
            ' runtime lookups are skipped.
            If mnHTML5Support = 0 Then
                Dim oKey As Microsoft.Win32.RegistryKey = Nothing
                Dim oSubKey As Microsoft.Win32.RegistryKey = Nothing
                Dim sVersionKey As String = String.Empty
                'Microsoft Windows Registry Editor Version 5.00
                '[HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}]
                '"name"="Microsoft Edge WebView"
                '"pv"="110.0.1587.46"
                Try
                    ' Opens the 64-bit registry view so that the WOW6432Node path is read as
                    ' written, even from a 32-bit process.
                    oKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                Catch
                End Try
                If oKey IsNot Nothing Then
                    Try
                        oSubKey = oKey.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                    Catch
                    End Try
                    ' Falls back to the same client key without WOW6432Node when the first path is
                    ' absent.
                    If oSubKey Is Nothing Then
                        Try
                            oSubKey = oKey.OpenSubKey("SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                        Catch
                        End Try
                    End If
                    If oSubKey IsNot Nothing Then
                        Try
                            'https://learn.microsoft.com/en-us/microsoft-edge/webview2/release-notes/
                            sVersionKey = CStr(oSubKey.GetValue("pv", String.Empty))
                        Catch
                        End Try
                        oSubKey.Dispose()
                    End If
                    oKey.Dispose()
                End If

                If String.IsNullOrEmpty(sVersionKey) = True Then
                    Try
                        ' Asks the WebView2 library for the installed runtime version. If none is
                        ' found the call throws, the exception is swallowed and sVersionKey stays
                        ' empty.
                        sVersionKey = Microsoft.Web.WebView2.Core.CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing)
                    Catch
                    End Try
                End If
                ' Any non-empty version string counts as supported; no minimum version is checked.
                If String.IsNullOrEmpty(sVersionKey) = True Then
                    mnHTML5Support = 1
                Else
                    mnHTML5Support = 2
                End If
            End If
            If mnHTML5Support = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
