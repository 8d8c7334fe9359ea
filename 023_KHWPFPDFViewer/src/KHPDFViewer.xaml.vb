' Displays a PDF one page at a time as a WPF image, rendering pages through MUPDFWrapper and
' caching them by zero-based page index. SetDocument checks the path on an idle DispatcherTimer
' tick and then starts LoadGrid, on a separate STA thread when a WPF application exists. LoadGrid
' renders up to the first two pages, then batches of up to 17 further pages when navigation
' reaches the end of what is loaded, and hands field reads and UI changes back to the dispatcher.
' msCurrentPDF doubles as a cancellation signal: MustTerminate compares it with the path a pass
' started with and stops the pass once it differs, which includes window closing. A Nothing
' moThread and a Nothing dtShowMore are the idle flags that navigation, zoom and timer ticks test
' before acting, and zoom is kept either as fit-to-width or as a percentage driven through the
' tbZoom text box.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports SelvoVan

Public Class KHPDFViewer

    ''' <summary>
    ''' Path of the document being shown. It is empty when there is none and "---exit---" once the
    ''' window starts closing. Background passes compare it with the path they started with to learn
    ''' that they must stop.
    ''' </summary>
    Private msCurrentPDF As String = String.Empty
    ''' <summary>
    ''' Not Nothing only while a background LoadGrid pass is running. KillmoThread clears it, and
    ''' the timer ticks, navigation and zoom handlers wait or do nothing until it is Nothing.
    ''' </summary>
    Private moThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Rendered pages keyed by zero-based page index. It is set to Nothing whenever a new path is
    ''' chosen and recreated by AddFirstImage when page 0 is loaded, so it holds pages of one
    ''' document at a time.
    ''' </summary>
    Private moImages As Dictionary(Of Integer, ImageSource)
    ''' <summary>
    ''' Page count reported by the wrapper on the last successful open. An open that neither
    ''' succeeds nor reports open_failure sets it to 0, so the later steps treat the document as
    ''' empty.
    ''' </summary>
    Private mnPages As Integer

    ''' <summary>
    ''' Highest zero-based page index loaded so far. A value of -1 means nothing is loaded yet, and
    ''' this makes LoadGrid do its short first pass.
    ''' </summary>
    Private mnLastPage As Integer

    ''' <summary>
    ''' Hosting window, held WithEvents so that its Closing event reaches MainWindow_Closing. It is
    ''' assigned in New and again when the control is loaded.
    ''' </summary>
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' True while the page is sized to the available width instead of a fixed percentage. The
    ''' viewer starts in this mode.
    ''' </summary>
    Private mbFitToWidth As Boolean = True

#Region " Zoom change event stuff "

    ''' <summary>
    ''' Zoom as a percentage, e.g. 150 for one and a half times the page's source width, and 0 until
    ''' a zoom is chosen. Turning fit-to-width on does not reset it.
    ''' </summary>
    Private mdCurrentZoom As Double

    ''' <summary>
    ''' Raised after the zoom mode or percentage changes: from both properties, from
    ''' tbZoom_TextChanged and from the plus/minus stepping.
    ''' </summary>
    Public Event ZoomSettingChanged()

    ''' <summary>
    ''' Error text shared by all instances. Each logged entry is appended to it, and nothing in this
    ''' class clears or trims it.
    ''' </summary>
    Private Shared msErrors As String

    ''' <summary>
    ''' Appends one entry to msErrors, separated from any earlier entry by a blank line. The entry
    ''' is sError, then " - " and the exception message when both are given; e.g. ("Open failed", an
    ''' exception saying "bad header") adds "Open failed - bad header", and (Nothing, ex) adds the
    ''' message alone.
    ''' </summary>
    Public Shared Sub LogPreviewError(ByVal sError As String, ByVal ex As Exception)
        If String.IsNullOrEmpty(msErrors) Then
            msErrors = String.Empty
        Else
            msErrors &= vbCrLf & vbCrLf
        End If

        If Not String.IsNullOrEmpty(sError) Then
            msErrors &= sError
            If ex IsNot Nothing Then
                msErrors &= " - "
            End If
        End If

        If ex IsNot Nothing Then
            msErrors &= ex.Message
        End If
    End Sub

    ''' <summary>
    ''' The setter only records the flag and raises ZoomSettingChanged. No layout is touched here;
    ''' the mode takes effect the next time a page is shown or the zoom text changes.
    ''' </summary>
    Public Property FitToWidth() As Boolean
        Get
            Return mbFitToWidth
        End Get
        Set(ByVal value As Boolean)
            mbFitToWidth = value
            RaiseEvent ZoomSettingChanged()
        End Set
    End Property

    ''' <summary>
    ''' Reads 0 in fit-to-width mode, whatever percentage is stored. The setter stores the
    ''' percentage without leaving fit-to-width mode.
    ''' </summary>
    Public Property ZoomFactor() As Double
        Get
            If mbFitToWidth Then
                Return 0
            Else
                Return mdCurrentZoom
            End If
        End Get
        Set(ByVal value As Double)
            mdCurrentZoom = value
            RaiseEvent ZoomSettingChanged()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Accessors for mnLastPage. In a threaded pass LoadGrid calls them inside Dispatcher.Invoke,
    ''' so the field is read and written on the UI thread.
    ''' </summary>
    Private Sub GetLastPage(ByRef npLastPage As Integer)
        npLastPage = mnLastPage
    End Sub

    Private Sub SetLastPage(ByVal npLastPage As Integer)
        mnLastPage = npLastPage
    End Sub

    ''' <summary>
    ''' Drops the reference only; the thread itself runs on to the end of its method. Clearing it is
    ''' what lets the timer ticks, navigation and zoom handlers treat loading as finished.
    ''' </summary>
    Private Sub KillmoThread()
        moThread = Nothing
    End Sub

    ''' <summary>
    ''' Renders the next batch of pages of msCurrentPDF into moImages and updates the display. With
    ''' bThreaded it runs on the worker thread, so field reads, grid changes and image hand-offs go
    ''' through Dispatcher.Invoke, which blocks until the UI thread has run them; with no
    ''' application or dispatcher the same calls are made directly. Each failure path clears
    ''' moThread. When bFirstAttempt is True it then waits one second and calls itself once more
    ''' with bFirstAttempt False, so a failed pass is retried at most once.
    ''' </summary>
    Private Sub LoadGrid(ByVal bThreaded As Boolean, ByVal bFirstAttempt As Boolean)

        Dim sCurrentPDF As String = String.Empty
        Dim nLastPage As Integer = 0

        ' Stays True only on a first pass (nLastPage below 0). In the dispatcher branch it is the
        ' condition for LoadRemainingImages to set up the navigation controls.
        Dim bNoImages As Boolean = True

        Try

            ' The path is copied into a local once. Every later MustTerminate check compares the
            ' live field against this copy.
            If bThreaded = False Then
                Try
                    GetCurrentPDF(sCurrentPDF)
                Catch ex As Exception
                    LogPreviewError("Error getting current PDF (1)", ex)
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (1)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            ' Retry: one second later the whole pass starts over and rereads the
                            ' path and the last page, so a retry picks up a document chosen in the
                            ' meantime.
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        ' Invoke is synchronous, so sCurrentPDF is filled in before this thread
                        ' goes on. An exception thrown inside the delegate comes back here and is
                        ' handled by the outer Catch.
                        System.Windows.Application.Current.Dispatcher.Invoke(
                            Sub()
                                GetCurrentPDF(sCurrentPDF)
                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Else
                        ' The application exists but has no dispatcher, so the read is made
                        ' directly; a failure follows the same log, clear and retry pattern.
                        Try
                            GetCurrentPDF(sCurrentPDF)
                        Catch ex As Exception
                            LogPreviewError("Error getting current PDF (2)", ex)
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (2)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    ' Without a current application there is no dispatcher to marshal to, so the
                    ' read is made directly on this thread.
                    Try
                        GetCurrentPDF(sCurrentPDF)
                    Catch ex As Exception
                        LogPreviewError("Error getting current PDF (3)", ex)
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (3)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If

        Catch ex As Exception
            ' Handles failures raised through Dispatcher.Invoke above, which has no inner Try of
            ' its own.
            LogPreviewError("Error getting current PDF for LoadGrid", ex)
            Try
                KillmoThread()
            Catch ex2 As Exception
                LogPreviewError("Error removing thread (4)", ex2)
            End Try
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub

        End Try

        Try

            ' nLastPage selects the batch. Below 0 means the short first pass; otherwise the pass
            ' continues after that page.
            If bThreaded = False Then
                Try
                    GetLastPage(nLastPage)
                Catch ex As Exception
                    LogPreviewError("Error Getting Last Page (1)", ex)
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (5)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        System.Windows.Application.Current.Dispatcher.Invoke(
                            Sub()
                                GetLastPage(nLastPage)
                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            GetLastPage(nLastPage)
                        Catch ex As Exception
                            LogPreviewError("Error Getting Last Page (2)", ex)
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (6)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    Try
                        GetLastPage(nLastPage)
                    Catch ex As Exception
                        LogPreviewError("Error Getting Last Page (3)", ex)
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (7)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If

        Catch ex As Exception
            LogPreviewError("Error getting last page for LoadGrid", ex)
            Try
                KillmoThread()
            Catch ex2 As Exception
                LogPreviewError("Error removing thread (8)", ex2)
            End Try
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub

        End Try

        ' Stops if the shown document changed while the steps above ran. MustTerminate has then
        ' already reset the display, and a first attempt retries once, reading the new path.
        If MustTerminate(sCurrentPDF) Then
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub
        End If

        Try

            If bThreaded = False Then
                Try
                    ' A first pass hides and resets the page navigation before any page is shown.
                    If nLastPage < 0 Then
                        ClearGrid()
                    Else
                        bNoImages = False
                    End If
                Catch ex As Exception
                    LogPreviewError("Error clearing Grid in LoadGrid (1)", ex)
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (9)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        ' The test needs no dispatcher because nLastPage is a local of this
                        ' method; only ClearGrid, which touches controls, is marshalled.
                        If nLastPage < 0 Then
                            System.Windows.Application.Current.Dispatcher.Invoke(
                                Sub()
                                    ClearGrid()
                                End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                        Else
                            bNoImages = False
                        End If
                    Else
                        Try
                            If nLastPage < 0 Then
                                ClearGrid()
                            Else
                                bNoImages = False
                            End If
                        Catch ex As Exception
                            LogPreviewError("Error clearing Grid in LoadGrid (2)", ex)
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (10)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    Try
                        If nLastPage < 0 Then
                            ClearGrid()
                        Else
                            bNoImages = False
                        End If
                    Catch ex As Exception
                        LogPreviewError("Error clearing Grid in LoadGrid (3)", ex)
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (11)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If

        Catch
            Try
                KillmoThread()
            Catch ex2 As Exception
                LogPreviewError("Error removing thread (12)", ex2)
            End Try
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub
        End Try

        ' Checked again right before opening, so a document switched during the grid reset is
        ' never opened by this pass.
        If MustTerminate(sCurrentPDF) Then
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub
        End If

        Dim openresult As SelvoVan.MUPDFWrapper.openfileresult
        Try
            openresult = MUPDFWrapper.openfile(sCurrentPDF)
        Catch
        End Try

        ' Three outcomes. Success loads pages. open_failure shows gPW through
        ' TerminatePasswordProtected and ends the pass. Any other result is logged and handled as
        ' a document with no pages.
        Select Case openresult
            Case SelvoVan.MUPDFWrapper.openfileresult.open_success
                Dim nPageCount As Integer

                If MustTerminate(sCurrentPDF) Then
                    Try
                        ' The file is open at this point, so it is closed before the pass gives
                        ' up.
                        MUPDFWrapper.closefile()
                    Catch
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End If

                ' The count is stored before any page is rendered, so bounds checks and navigation
                ' see the full page count even though only some pages are cached.
                nPageCount = MUPDFWrapper.PageCount
                mnPages = nPageCount
                If nPageCount > 0 Then
                    Dim nStartPage As Integer
                    Dim nLastLoadPage As Integer
                    ' Batch bounds, with the end exclusive. First pass (nLastPage = -1): pages 0
                    ' and 1, or only page 0 for a one-page file. Later passes: the 17 pages after
                    ' nLastPage, capped at the page count; e.g. nLastPage 1 loads pages 2 to 18 of
                    ' a 50-page file, or pages 2 to 9 of a 10-page file.
                    If nLastPage < 0 Then
                        nStartPage = 0
                        If mnPages > nLastPage + 2 Then
                            nLastLoadPage = nLastPage + 3
                        Else
                            nLastLoadPage = mnPages
                        End If
                    Else
                        nStartPage = nLastPage + 1
                        If mnPages > nLastPage + 17 Then
                            nLastLoadPage = nLastPage + 18
                        Else
                            nLastLoadPage = mnPages
                        End If
                    End If

                    For nPage As Integer = nStartPage To nLastLoadPage - 1

                        ' nLastPage advances before rendering, so it names the page being
                        ' attempted. After the loop it is the last page reached, and SetLastPage
                        ' stores it as the progress mark.
                        nLastPage = nPage

                        Dim oImage As ImageSource = Nothing

                        ' Checked before each page, so a document switch stops the batch between
                        ' pages.
                        If MustTerminate(sCurrentPDF) Then
                            Try
                                MUPDFWrapper.closefile()
                            Catch
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End If
                        Try
                            ' Cached pages are reused. Only pages missing from the cache go
                            ' through MUPDFWrapper.PageImageSource.
                            If moImages IsNot Nothing Then
                                If moImages.ContainsKey(nPage) Then
                                    oImage = moImages(nPage)
                                Else
                                    oImage = MUPDFWrapper.PageImageSource(nPage)
                                End If
                            Else
                                oImage = MUPDFWrapper.PageImageSource(nPage)
                            End If
                        Catch ex As Exception
                            ' A render failure closes the file and abandons the pass, retrying
                            ' once on a first attempt. No progress is recorded for this batch, so
                            ' mnLastPage stays where it was.
                            Try
                                MUPDFWrapper.closefile()
                            Catch
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                        ' A Nothing page ends the batch early. Stepping nLastPage back leaves it
                        ' on the last page actually obtained, so the next pass starts again at the
                        ' missing page.
                        If oImage Is Nothing Then
                            nLastPage -= 1
                            Exit For
                        End If

                        ' Checked again after rendering, so a page rendered for a document that is
                        ' no longer current is not handed to the display.
                        If MustTerminate(sCurrentPDF) Then
                            Try
                                MUPDFWrapper.closefile()
                            Catch
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End If

                        ' Page 0 goes through AddFirstImage, which also shows it and starts a new
                        ' cache; later pages are only added to the cache. The ContainsKey test
                        ' keeps Dictionary.Add from failing on a page that is already present.
                        Try
                            If bThreaded = False Then
                                Try
                                    If moImages Is Nothing OrElse moImages.ContainsKey(nPage) = False Then
                                        If nPage = 0 Then
                                            AddFirstImage(oImage, nPageCount)
                                        Else
                                            AddFurtherImage(nPage, oImage)
                                        End If
                                    End If
                                Catch ex As Exception
                                    Try
                                        MUPDFWrapper.closefile()
                                    Catch
                                    End Try
                                    Try
                                        KillmoThread()
                                    Catch ex2 As Exception
                                        LogPreviewError("Error removing thread (13)", ex2)
                                    End Try
                                    Try
                                        If bFirstAttempt Then
                                            System.Threading.Thread.Sleep(1000)
                                            LoadGrid(bThreaded, False)
                                        End If
                                    Catch
                                    End Try
                                    Exit Sub
                                End Try
                            Else
                                If Not System.Windows.Application.Current Is Nothing Then
                                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                                        If nPage = 0 Then
                                            ' Images are handed over at Render priority. The cache
                                            ' test sits inside the delegate, so it sees moImages
                                            ' as it is on the UI thread at that moment.
                                            System.Windows.Application.Current.Dispatcher.Invoke(
                                                Sub()
                                                    If moImages Is Nothing OrElse moImages.ContainsKey(nPage) = False Then
                                                        AddFirstImage(oImage, nPageCount)
                                                    End If
                                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                        Else
                                            System.Windows.Application.Current.Dispatcher.Invoke(
                                                Sub()
                                                    If moImages.ContainsKey(nPage) = False Then
                                                        AddFurtherImage(nPage, oImage)
                                                    End If
                                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                        End If
                                    Else
                                        Try
                                            If moImages Is Nothing OrElse moImages.ContainsKey(nPage) = False Then
                                                If nPage = 0 Then
                                                    AddFirstImage(oImage, nPageCount)
                                                Else
                                                    AddFurtherImage(nPage, oImage)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            Try
                                                MUPDFWrapper.closefile()
                                            Catch
                                            End Try
                                            Try
                                                KillmoThread()
                                            Catch ex2 As Exception
                                                LogPreviewError("Error removing thread (13)", ex2)
                                            End Try
                                            Try
                                                If bFirstAttempt Then
                                                    System.Threading.Thread.Sleep(1000)
                                                    LoadGrid(bThreaded, False)
                                                End If
                                            Catch
                                            End Try
                                            Exit Sub
                                        End Try
                                    End If
                                Else
                                    Try
                                        If moImages Is Nothing OrElse moImages.ContainsKey(nPage) = False Then
                                            If nPage = 0 Then
                                                AddFirstImage(oImage, nPageCount)
                                            Else
                                                AddFurtherImage(nPage, oImage)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        Try
                                            MUPDFWrapper.closefile()
                                        Catch
                                        End Try
                                        Try
                                            KillmoThread()
                                        Catch ex2 As Exception
                                            LogPreviewError("Error removing thread (14)", ex2)
                                        End Try
                                        Try
                                            If bFirstAttempt Then
                                                System.Threading.Thread.Sleep(1000)
                                                LoadGrid(bThreaded, False)
                                            End If
                                        Catch
                                        End Try
                                        Exit Sub
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            ' The sentinel never equals msCurrentPDF, which only holds an empty
                            ' string, a path ending in .pdf or "---exit---". This call therefore
                            ' closes the file, resets the display and returns True, which ends the
                            ' pass after any failure while adding an image.
                            If MustTerminate("----error----") Then
                                Try
                                    MUPDFWrapper.closefile()
                                Catch
                                End Try
                                Try
                                    If bFirstAttempt Then
                                        System.Threading.Thread.Sleep(1000)
                                        LoadGrid(bThreaded, False)
                                    End If
                                Catch
                                End Try
                                Exit Sub
                            End If
                        End Try
                        ' Checked once more after the page has been added, before the next page is
                        ' started.
                        If MustTerminate(sCurrentPDF) Then
                            Try
                                MUPDFWrapper.closefile()
                            Catch
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End If
                    Next

                End If

                ' Closes the file after a completed or early-ended batch. Paths that leave the
                ' loop with Exit Sub close it themselves.
                MUPDFWrapper.closefile()

            ' The open_failure result hides the page image and shows gPW instead. The pass ends
            ' here with no retry and leaves mnPages, mnLastPage and the navigation unchanged.
            Case SelvoVan.MUPDFWrapper.openfileresult.open_failure
                Try
                    If bThreaded = False Then
                        Try
                            TerminatePasswordProtected()
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (15)", ex2)
                            End Try
                            Exit Sub
                        End Try
                    Else
                        If Not System.Windows.Application.Current Is Nothing Then
                            If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                                System.Windows.Application.Current.Dispatcher.Invoke(
                                    Sub()
                                        TerminatePasswordProtected()
                                    End Sub, System.Windows.Threading.DispatcherPriority.Render)
                            Else
                                Try
                                    TerminatePasswordProtected()
                                Catch ex As Exception
                                    Try
                                        KillmoThread()
                                    Catch ex2 As Exception
                                        LogPreviewError("Error removing thread (16)", ex2)
                                    End Try
                                    Exit Sub
                                End Try
                            End If
                        Else
                            Try
                                TerminatePasswordProtected()
                            Catch ex As Exception
                                Try
                                    KillmoThread()
                                Catch ex2 As Exception
                                    LogPreviewError("Error removing thread (17)", ex2)
                                End Try
                                Exit Sub
                            End Try
                        End If
                    End If
                Catch
                End Try
                Exit Sub

            ' Any other result is logged. mnPages 0 then makes Terminate clear the image, and
            ' makes LoadRemainingImages hide the navigation when it runs.
            Case Else
                Try
                    LogPreviewError("Error opening PDF: " & openresult.ToString(), Nothing)
                Catch
                End Try
                mnPages = 0

        End Select

        Try

            ' Last cancellation check before the UI is updated for this batch.
            If MustTerminate(sCurrentPDF) Then
                Try
                    If bFirstAttempt Then
                        System.Threading.Thread.Sleep(1000)
                        LoadGrid(bThreaded, False)
                    End If
                Catch
                End Try
                Exit Sub
            End If

            ' Without a dispatcher, navigation is set up after every batch. On the dispatcher it
            ' is set up only after a first pass (bNoImages), so continuing batches leave the
            ' current page, buttons and label as they are.
            If bThreaded = False Then
                Try
                    LoadRemainingImages()
                Catch ex As Exception
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (18)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        If bNoImages Then
                            System.Windows.Application.Current.Dispatcher.Invoke(
                                Sub()
                                    LoadRemainingImages()
                                End Sub, System.Windows.Threading.DispatcherPriority.Render)
                        End If
                    Else
                        Try
                            LoadRemainingImages()
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (19)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    Try
                        LoadRemainingImages()
                    Catch ex As Exception
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (20)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If

        Catch
        End Try

        ' Stores the last page reached. btnNext_Click and HandleKey compare the next page against
        ' it to decide when another batch is needed.
        Try
            If bThreaded = False Then
                Try
                    SetLastPage(nLastPage)
                Catch ex As Exception
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (21)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        System.Windows.Application.Current.Dispatcher.Invoke(
                            Sub()
                                SetLastPage(nLastPage)
                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            SetLastPage(nLastPage)
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (22)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    Try
                        SetLastPage(nLastPage)
                    Catch ex As Exception
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (23)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If
        Catch ex As Exception
            Try
                KillmoThread()
            Catch ex2 As Exception
                LogPreviewError("Error removing thread (24)", ex2)
            End Try
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub
        End Try

        ' Terminate runs last, on the UI thread. It shows or clears the image, refreshes the zoom
        ' text and clears moThread, and clearing moThread is what lets the next batch or document
        ' start.
        Try

            If bThreaded = False Then
                Try
                    Terminate()
                Catch ex As Exception
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (25)", ex2)
                    End Try
                    Try
                        If bFirstAttempt Then
                            System.Threading.Thread.Sleep(1000)
                            LoadGrid(bThreaded, False)
                        End If
                    Catch
                    End Try
                    Exit Sub
                End Try
            Else
                If Not System.Windows.Application.Current Is Nothing Then
                    If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                        System.Windows.Application.Current.Dispatcher.Invoke(
                            Sub()
                                Terminate()
                            End Sub, System.Windows.Threading.DispatcherPriority.Render)
                    Else
                        Try
                            Terminate()
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (26)", ex2)
                            End Try
                            Try
                                If bFirstAttempt Then
                                    System.Threading.Thread.Sleep(1000)
                                    LoadGrid(bThreaded, False)
                                End If
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                Else
                    Try
                        Terminate()
                    Catch ex As Exception
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (27)", ex2)
                        End Try
                        Try
                            If bFirstAttempt Then
                                System.Threading.Thread.Sleep(1000)
                                LoadGrid(bThreaded, False)
                            End If
                        Catch
                        End Try
                        Exit Sub
                    End Try
                End If
            End If

        Catch ex As Exception
            Try
                KillmoThread()
            Catch ex2 As Exception
                LogPreviewError("Error removing thread (28)", ex2)
            End Try
            Try
                If bFirstAttempt Then
                    System.Threading.Thread.Sleep(1000)
                    LoadGrid(bThreaded, False)
                End If
            Catch
            End Try
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Copies msCurrentPDF out through a ByRef parameter, so a Dispatcher.Invoke delegate can hand
    ''' the value to a local of the calling thread.
    ''' </summary>
    Private Sub GetCurrentPDF(ByRef sCurrentPDF As String)
        sCurrentPDF = msCurrentPDF
    End Sub

    ''' <summary>
    ''' Returns True when the pass that started with sLastPDF must stop, either because msCurrentPDF
    ''' now differs from it or because reading it failed. Before returning True it closes the
    ''' wrapper's file and runs Terminate on the UI thread, or at least clears moThread, so callers
    ''' only have to retry or exit. E.g. a pass started for a.pdf returns True once SetDocument has
    ''' accepted b.pdf, and also once closing has set "---exit---".
    ''' </summary>
    Private Function MustTerminate(ByVal sLastPDF As String) As Boolean

        Dim sCurrentPDF As String = String.Empty
        Dim app As System.Windows.Application = Nothing
        If Not System.Windows.Application.Current Is Nothing Then
            app = System.Windows.Application.Current
        End If
        Try
            If Not app Is Nothing Then
                If Not app.Dispatcher Is Nothing Then
                    ' The read is marshalled, so the field is seen as the UI thread last set it.
                    app.Dispatcher.Invoke(
                        Sub()
                            GetCurrentPDF(sCurrentPDF)
                        End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                Else
                    Try
                        GetCurrentPDF(sCurrentPDF)
                    Catch ex As Exception
                        Try
                            MUPDFWrapper.closefile()
                        Catch
                        End Try
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (29)", ex2)
                        End Try
                        Return True
                    End Try
                End If
            Else
                Try
                    GetCurrentPDF(sCurrentPDF)
                Catch ex As Exception
                    Try
                        MUPDFWrapper.closefile()
                    Catch
                    End Try
                    Try
                        KillmoThread()
                    Catch ex2 As Exception
                        LogPreviewError("Error removing thread (30)", ex2)
                    End Try
                    Return True
                End Try
            End If
        Catch
            ' Any failure while reading the path is taken as a request to stop. The file is closed
            ' and the display is reset, or moThread is cleared if the reset fails too.
            Try
                MUPDFWrapper.closefile()
            Catch
            End Try
            Try
                If Not app Is Nothing Then
                    If Not app.Dispatcher Is Nothing Then
                        app.Dispatcher.Invoke(
                            Sub()
                                Terminate()
                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            Terminate()
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (31)", ex2)
                            End Try
                            Return True
                        End Try
                    End If
                Else
                    Try
                        Terminate()
                    Catch ex As Exception
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (32)", ex2)
                        End Try
                        Return True
                    End Try
                End If
            Catch ex As Exception
                Try
                    KillmoThread()
                Catch ex2 As Exception
                    LogPreviewError("Error removing thread (33)", ex2)
                End Try
            End Try
            Return True
        End Try

        ' A path that differs from the one this pass began with means another file was accepted or
        ' the window is closing. The open file is closed and Terminate resets the display on the
        ' UI thread before True is returned.
        If Not sCurrentPDF = sLastPDF Then
            Try
                MUPDFWrapper.closefile()
            Catch
            End Try
            Try
                If Not app Is Nothing Then
                    If Not app.Dispatcher Is Nothing Then
                        app.Dispatcher.Invoke(
                            Sub()
                                Terminate()
                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            Terminate()
                        Catch ex As Exception
                            Try
                                KillmoThread()
                            Catch ex2 As Exception
                                LogPreviewError("Error removing thread (34)", ex2)
                            End Try
                            Return True
                        End Try
                    End If
                Else
                    Try
                        Terminate()
                    Catch ex As Exception
                        Try
                            KillmoThread()
                        Catch ex2 As Exception
                            LogPreviewError("Error removing thread (35)", ex2)
                        End Try
                        Return True
                    End Try
                End If
            Catch ex As Exception
                Try
                    KillmoThread()
                Catch ex2 As Exception
                    LogPreviewError("Error removing thread (36)", ex2)
                End Try
            End Try
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Handles the wrapper's open_failure result. It hides the page image, shows gPW, restores the
    ''' fit button's highlight and marks loading as finished.
    ''' </summary>
    Private Sub TerminatePasswordProtected()
        imgImage.Visibility = Windows.Visibility.Collapsed

        gPW.Visibility = Windows.Visibility.Visible

        ' The fit button is light blue while fit-to-width is on and transparent otherwise.
        ' Terminate and tbZoom_TextChanged follow the same rule.
        If Not mbFitToWidth Then
            gbtnFit.Background = System.Windows.Media.Brushes.Transparent
        Else
            gbtnFit.Background = System.Windows.Media.Brushes.LightBlue
        End If

        Try
            KillmoThread()
        Catch ex As Exception
            LogPreviewError("Error removing thread (37)", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a load pass on the UI thread. It shows the image if the document has pages and clears
    ''' it otherwise, hides gPW, clears moThread and writes the effective zoom into tbZoom.
    ''' </summary>
    Private Sub Terminate()
        If mnPages = 0 Then
            imgImage.Source = Nothing
            imgImage.Visibility = Windows.Visibility.Collapsed
        Else
            imgImage.Visibility = Windows.Visibility.Visible
        End If

        gPW.Visibility = Windows.Visibility.Collapsed

        If Not mbFitToWidth Then
            gbtnFit.Background = System.Windows.Media.Brushes.Transparent
        Else
            gbtnFit.Background = System.Windows.Media.Brushes.LightBlue
        End If

        Try
            KillmoThread()
        Catch ex As Exception
            LogPreviewError("Error removing thread (38)", ex)
        End Try

        ' Scale as the ratio of shown width to source width, left at 0 when it cannot be worked
        ' out.
        Dim dAppliedScale As Double = 0

        ' The handler is detached while Text is set, so this display-only update does not run
        ' tbZoom_TextChanged and change the layout or the zoom mode.
        RemoveHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged

        Try
            ' A stored percentage wins even in fit-to-width mode; otherwise the scale is measured
            ' from the container. E.g. mdCurrentZoom 150 gives 1.5, and with no stored zoom a
            ' 900-wide container showing a 600-wide page also gives 1.5.
            If Not mdCurrentZoom = 0 Then
                dAppliedScale = mdCurrentZoom / 100
            ElseIf imgImage.Visibility <> Visibility.Collapsed AndAlso Not imgImage.Source Is Nothing AndAlso Not Double.IsNaN(imgImage.Source.Width) Then
                dAppliedScale = gContainer.ActualWidth / imgImage.Source.Width
            End If
        Catch
        End Try

        ' In fit-to-width mode only "(auto)" is shown. In percentage mode the scale goes back to a
        ' percentage with two decimals, so 1.5 becomes "150.00" in a culture that uses a point as
        ' its decimal separator. With a scale of 0 the text stays as it was.
        If Not dAppliedScale = 0 Then
            If Not mbFitToWidth Then
                tbZoom.Text = Format(dAppliedScale * 100, "N2")
            Else
                tbZoom.Text = "(auto)"
            End If
        End If

        AddHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged
    End Sub

    ''' <summary>
    ''' Hides and resets all page navigation before a new document's first page is shown. Setting
    ''' Value to 0 raises sbPage_ValueChanged if it was not 0 already.
    ''' </summary>
    Private Sub ClearGrid()
        sbPage.IsEnabled = False
        sbPage.Visibility = Windows.Visibility.Collapsed
        btnNext.Visibility = Windows.Visibility.Collapsed
        imgNext.Visibility = Windows.Visibility.Collapsed
        btnPrevious.Visibility = Windows.Visibility.Collapsed
        imgPrevious.Visibility = Windows.Visibility.Collapsed
        tbPage.Visibility = Windows.Visibility.Collapsed
        sbPage.Value = 0
        sbPage.Minimum = 0
        sbPage.Maximum = 0
    End Sub

    ''' <summary>
    ''' Shows page 0 and starts a fresh cache that holds only it. In fit-to-width mode the
    ''' horizontal scroll bar is disabled, so the ScrollViewer gives its content only the visible
    ''' width. Otherwise gContainer gets a fixed width; e.g. zoom 200 on a 600-wide page gives 1200.
    ''' </summary>
    Private Sub AddFirstImage(ByVal oImage As ImageSource, ByVal nPages As Integer)
        imgImage.Source = oImage
        imgImage.Visibility = Windows.Visibility.Visible

        If mbFitToWidth Then
            If Not svInnerContainer Is Nothing Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            End If
        Else
            If Not svInnerContainer Is Nothing Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            End If
        End If

        If Not oImage Is Nothing AndAlso Not mbFitToWidth Then
            gContainer.Width = (mdCurrentZoom * imgImage.Source.Width) / 100
        End If

        ' Replacing the dictionary drops any pages still held from earlier. The forced collection
        ' then lets their image memory be reclaimed at once instead of later.
        moImages = New Dictionary(Of Integer, ImageSource)

        moImages.Add(0, oImage)

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Callers test ContainsKey first, since Dictionary.Add throws on an index that is already
    ''' present.
    ''' </summary>
    Private Sub AddFurtherImage(ByVal nIndex As Integer, ByVal oImage As ImageSource)
        moImages.Add(nIndex, oImage)
    End Sub

    ''' <summary>
    ''' Sets up page navigation from mnPages. With one page or none, the scroll maximum is 0 and
    ''' every navigation control is hidden. With more, the maximum is the last zero-based index (10
    ''' pages give 9), Previous is disabled because page 1 is shown, Next is enabled, and the label
    ''' reads "1" of the page count.
    ''' </summary>
    Private Sub LoadRemainingImages()
        If mnPages = 1 Then
            sbPage.Maximum = mnPages - 1
            sbPage.Visibility = Windows.Visibility.Collapsed
            btnPrevious.Visibility = Windows.Visibility.Collapsed
            imgPrevious.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Collapsed
            imgNext.Visibility = Windows.Visibility.Collapsed
            tbPage.Visibility = Windows.Visibility.Collapsed
        ElseIf mnPages = 0 Then
            sbPage.Maximum = 0
            sbPage.Visibility = Windows.Visibility.Collapsed
            btnPrevious.Visibility = Windows.Visibility.Collapsed
            imgPrevious.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Collapsed
            imgNext.Visibility = Windows.Visibility.Collapsed
            tbPage.Visibility = Windows.Visibility.Collapsed
        Else
            sbPage.Maximum = mnPages - 1
            btnPrevious.Visibility = Windows.Visibility.Visible
            imgPrevious.Visibility = Windows.Visibility.Visible
            btnPrevious.IsEnabled = False
            btnNext.Visibility = Windows.Visibility.Visible
            imgNext.Visibility = Windows.Visibility.Visible
            btnNext.IsEnabled = True
            rPage.Text = "1"
            rPages.Text = mnPages.ToString
            tbPage.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Fires once the dispatcher is idle, at least 100 ms after SetDocument. It keeps ticking every
    ''' 100 ms while an earlier pass still holds moThread.
    ''' </summary>
    Private WithEvents dtShowDocument As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Started by navigation when the next page lies beyond the loaded batch, and its tick runs the
    ''' next LoadGrid batch. While it exists, navigation does nothing.
    ''' </summary>
    Private WithEvents dtShowMore As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Only queues the switch. Earlier timers are stopped, the image is hidden and the path travels
    ''' in the new timer's Tag, so when calls come in quick succession only the last path is loaded.
    ''' </summary>
    Public Sub SetDocument(ByVal sFileName As String)
        Me.KillTimers()

        Me.imgImage.Visibility = Visibility.Collapsed

        Me.dtShowDocument = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        Me.dtShowDocument.Interval = TimeSpan.FromMilliseconds(100)
        Me.dtShowDocument.Tag = sFileName
        Me.dtShowDocument.Start()
    End Sub

    Private Sub dtShowDocument_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtShowDocument.Tick

        Dim sFileName As String = String.Empty

        ' While a pass is running nothing happens and the timer ticks again. The switch therefore
        ' waits until the current pass clears moThread.
        If moThread Is Nothing Then

            Try
                sFileName = CType(dtShowDocument.Tag, String)
            Catch
            End Try

            ' Each rejection (no name, a missing file, no extension, or an extension other than
            ' .pdf in any letter case) leaves the viewer empty and stops the timers, so the tick
            ' does not repeat.
            If String.IsNullOrEmpty(sFileName) Then
                moImages = Nothing
                msCurrentPDF = String.Empty
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If Not File.Exists(sFileName) Then
                moImages = Nothing
                msCurrentPDF = String.Empty
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If String.IsNullOrEmpty(Path.GetExtension(sFileName)) Then
                moImages = Nothing
                msCurrentPDF = String.Empty
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If Not Path.GetExtension(sFileName).ToLower = ".pdf" Then
                moImages = Nothing
                msCurrentPDF = String.Empty
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            ' Accepted. The cache is emptied and the path becomes current, which also makes any
            ' pass still checking the old path stop. mnLastPage -1 selects the short first pass.
            KillTimers()

            moImages = Nothing
            msCurrentPDF = sFileName
            mnLastPage = -1

            ' Without a WPF application the pass runs right here on the UI thread. Otherwise it
            ' runs on a new thread set to the single-threaded apartment before it starts, and
            ' moThread marks the viewer busy until Terminate clears it.
            If System.Windows.Application.Current Is Nothing Then
                LoadGrid(False, True)
            Else
                moThread = New System.Threading.Thread(
                    Sub()
                        LoadGrid(True, True)
                    End Sub)
                moThread.SetApartmentState(ApartmentState.STA)
                moThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The exit marker differs from any document path, so a running pass sees MustTerminate return
    ''' True and stops. The cache is released at the same time.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_oME.Closing
        msCurrentPDF = "---exit---"
        moImages = Nothing
    End Sub

    ''' <summary>
    ''' Shows the page selected on sbPage. A page not yet cached is rendered here on the UI thread
    ''' and added to the cache. The image is cleared first, so a page that cannot be obtained leaves
    ''' the view empty.
    ''' </summary>
    Private Sub sbPage_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sbPage.ValueChanged
        Dim nSelectedPage As Integer = CType(sbPage.Value, Integer)

        If Not imgImage Is Nothing Then
            imgImage.Source = Nothing
        End If

        ' A page index at or beyond mnPages, or a viewer with no cache, is ignored, and the view
        ' stays cleared.
        If Not moImages Is Nothing AndAlso mnPages > nSelectedPage Then

            Dim oImage As ImageSource = Nothing

            Try
                If Not moImages.ContainsKey(nSelectedPage) Then
                    Dim sCurrentPDF As String = String.Empty
                    Try
                        GetCurrentPDF(sCurrentPDF)
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sCurrentPDF) Then
                        Dim openresult As SelvoVan.MUPDFWrapper.openfileresult = MUPDFWrapper.openfile(sCurrentPDF)
                        If openresult = SelvoVan.MUPDFWrapper.openfileresult.open_success Then
                            ' The file is opened for this one page only and closed again right
                            ' after. A document switch in between ends the handler without showing
                            ' anything.
                            If MustTerminate(sCurrentPDF) Then
                                Try
                                    MUPDFWrapper.closefile()
                                Catch
                                End Try
                                Exit Sub
                            End If
                            Try
                                oImage = MUPDFWrapper.PageImageSource(nSelectedPage)
                            Catch ex As Exception
                                Try
                                    MUPDFWrapper.closefile()
                                Catch
                                End Try
                                Exit Sub
                            End Try
                            MUPDFWrapper.closefile()
                        End If
                    End If
                    If Not oImage Is Nothing Then
                        moImages.Add(nSelectedPage, oImage)
                    End If
                End If

                ' Throws when the page could not be rendered. The Catch swallows this and oImage
                ' stays Nothing, so the view stays empty.
                oImage = moImages(nSelectedPage)
            Catch
            End Try

            If Not oImage Is Nothing Then
                Try
                    imgImage.Source = oImage
                    imgImage.Visibility = Windows.Visibility.Visible

                    ' Same sizing rules as AddFirstImage, so each page keeps the current zoom mode
                    ' as the user moves through the document.
                    If mbFitToWidth Then
                        If Not svInnerContainer Is Nothing Then
                            svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                        End If
                    Else
                        If Not svInnerContainer Is Nothing Then
                            svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                        End If
                    End If

                    If Not oImage Is Nothing AndAlso Not mbFitToWidth Then
                        gContainer.Width = (mdCurrentZoom * imgImage.Source.Width) / 100
                    End If
                Catch
                End Try
            Else
                imgImage.Source = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Assigning the WithEvents field hooks Closing for whatever window GetWindow returns here.
    ''' KHPDFViewer_Loaded tries again once the control is loaded.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        Try
            m_oME = Window.GetWindow(Me)
        Catch
        End Try

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub KHPDFViewer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The parent window is only known once the control is loaded.
        Try
            Dim oWindow As Window = Window.GetWindow(Me)
            ' A Nothing result keeps the earlier assignment.
            If oWindow IsNot Nothing Then
                m_oME = oWindow
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Applies the zoom typed into tbZoom. A number above 0 and up to 5000 is a percentage.
    ''' Anything else, including empty text and "(auto)", switches to fit-to-width. It does nothing
    ''' while a pass is running or while the inner scroll viewer is hidden.
    ''' </summary>
    Private Sub tbZoom_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        If svInnerContainer.Visibility = Visibility.Visible AndAlso moThread Is Nothing Then

            Dim dBaseZoom As Double

            Dim dZoom As Double = 0

            ' The handler is detached while it runs, because the fit branch writes "(auto)" into
            ' the same box and would otherwise re-enter.
            RemoveHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged

            Try
                dBaseZoom = gContainer.ActualWidth / imgImage.Source.Width
            Catch
            End Try

            Try
                If Not Double.TryParse(tbZoom.Text, dZoom) Then
                    dZoom = 0
                End If
            Catch
            End Try

            ' E.g. "-5", "0" and "6000" all become 0 and select fit-to-width.
            If dZoom <= 0 Then
                dZoom = 0
            ElseIf dZoom > 5000 Then
                dZoom = 0
            End If

            Dim app As System.Windows.Application = Nothing
            If Not System.Windows.Application.Current Is Nothing Then
                app = System.Windows.Application.Current
            End If

            ' The synchronous Render-priority call with an empty delegate lets queued work of
            ' Render priority and above run first. This brings layout up to date before
            ' ActualWidth is read below.
            If dZoom = 0 Then
                If Not app Is Nothing Then
                    app.Dispatcher.Invoke(
                        Sub()
                            DummySub()
                        End Sub, System.Windows.Threading.DispatcherPriority.Render)
                End If

                Try
                    ' The fit scale is the parent ScrollViewer's width less 17, divided by the
                    ' page width. An 817-wide viewer and a 1600-wide page give 0.5, so gContainer
                    ' becomes 800 wide.
                    dBaseZoom = ((TryCast(gContainer.Parent, ScrollViewer).ActualWidth - 17)) / imgImage.Source.Width
                Catch
                End Try

                If Not dBaseZoom = 0 Then
                    tbZoom.Text = "(auto)"
                End If

                If Not gContainer Is Nothing Then
                    If Not imgImage Is Nothing AndAlso Not imgImage.Source Is Nothing AndAlso dBaseZoom > 0 Then
                        gContainer.Width = dBaseZoom * imgImage.Source.Width
                    End If
                    gContainer.HorizontalAlignment = HorizontalAlignment.Stretch
                End If

                If Not svInnerContainer Is Nothing Then
                    svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                End If

                ' mdCurrentZoom is left as it was; only this flag makes ZoomFactor read 0.
                mbFitToWidth = True

                If Not gbtnFit Is Nothing Then
                    gbtnFit.Background = System.Windows.Media.Brushes.LightBlue
                End If

                RaiseEvent ZoomSettingChanged()
            Else

                If Not gContainer Is Nothing Then
                    gContainer.HorizontalAlignment = HorizontalAlignment.Left
                End If

                If Not svInnerContainer Is Nothing Then
                    svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                End If

                ' Percentage mode: e.g. 150 on a 600-wide page makes gContainer 900 wide,
                ' left-aligned, with a horizontal scroll bar when it overflows.
                If Not gContainer Is Nothing AndAlso Not imgImage Is Nothing AndAlso Not imgImage.Source Is Nothing AndAlso dZoom > 0 Then
                    gContainer.Width = (dZoom / 100) * imgImage.Source.Width
                End If

                mbFitToWidth = False
                mdCurrentZoom = dZoom

                If Not gbtnFit Is Nothing Then
                    gbtnFit.Background = System.Windows.Media.Brushes.Transparent
                End If

                RaiseEvent ZoomSettingChanged()

            End If

            AddHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged
        End If
    End Sub

    ''' <summary>
    ''' Steps back one page. Changing Value raises sbPage_ValueChanged, which shows the page. rPage
    ''' shows the one-based number; e.g. Value 2 displays "3".
    ''' </summary>
    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrevious.Click
        ' Moving back from index 1 reaches the first page, so Previous is disabled before the
        ' move.
        If sbPage.Value = 1 Then
            btnPrevious.IsEnabled = False
        End If
        sbPage.Value = sbPage.Value - 1
        If sbPage.Value < sbPage.Maximum Then
            btnNext.IsEnabled = True
        Else
            btnNext.IsEnabled = False
        End If

        rPage.Text = (sbPage.Value + 1).ToString()
    End Sub

    ''' <summary>
    ''' Steps forward one page. When the next page is beyond the loaded batch, it instead starts
    ''' dtShowMore to load the next batch and leaves the page unchanged. It is ignored while a pass
    ''' or a pending batch timer exists.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        If moThread Is Nothing AndAlso dtShowMore Is Nothing Then
            ' E.g. after the first pass mnLastPage is 1. On page index 1 of 10, 2 > 1 and 2 < 10,
            ' so a batch of pages 2 to 9 is queued, and a later press moves on.
            If sbPage.Value + 1 > mnLastPage AndAlso sbPage.Value + 1 < mnPages Then
                KillTimers()
                Me.dtShowMore = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                Me.dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
                Me.dtShowMore.Start()
                Exit Sub
            End If
            ' Reaching the last index disables Next before the move.
            If sbPage.Value = sbPage.Maximum - 1 Then
                btnNext.IsEnabled = False
            End If
            sbPage.Value = sbPage.Value + 1
            If sbPage.Value > 0 Then
                btnPrevious.IsEnabled = True
            Else
                btnPrevious.IsEnabled = False
            End If
            rPage.Text = (sbPage.Value + 1).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Setting both timers to Nothing also unhooks their WithEvents handlers. A Nothing dtShowMore
    ''' is what navigation checks before moving again.
    ''' </summary>
    Private Sub KillTimers()
        If Not Me.dtShowDocument Is Nothing Then
            Try
                Me.dtShowDocument.Stop()
            Catch
            End Try
            Me.dtShowDocument = Nothing
        End If
        If Not Me.dtShowMore Is Nothing Then
            Try
                Me.dtShowMore.Stop()
            Catch
            End Try
            Me.dtShowMore = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Continues loading the current document. It waits for any running pass, rechecks the path
    ''' with the same rules as dtShowDocument_Tick, and starts LoadGrid without resetting moImages
    ''' or mnLastPage, so the pass picks up after the last loaded page.
    ''' </summary>
    Private Sub dtShowMore_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtShowMore.Tick
        If moThread Is Nothing Then
            If String.IsNullOrEmpty(msCurrentPDF) Then
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If Not File.Exists(msCurrentPDF) Then
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If String.IsNullOrEmpty(Path.GetExtension(msCurrentPDF)) Then
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            If Not Path.GetExtension(msCurrentPDF).ToLower = ".pdf" Then
                KillTimers()
                imgImage.Source = Nothing
                Exit Sub
            End If

            KillTimers()

            If System.Windows.Application.Current Is Nothing Then
                LoadGrid(False, True)
            Else
                moThread = New System.Threading.Thread(
                    Sub()
                        LoadGrid(True, True)
                    End Sub)
                moThread.SetApartmentState(ApartmentState.STA)
                moThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty target for the Render-priority Invoke in tbZoom_TextChanged.
    ''' </summary>
    Private Sub DummySub()

    End Sub

    ''' <summary>
    ''' Clearing the text runs tbZoom_TextChanged, which treats empty text as a request for
    ''' fit-to-width.
    ''' </summary>
    Private Sub gbtnFit_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gbtnFit.MouseLeftButtonUp
        tbZoom.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Moves the zoom to the next or previous stop of 6.25, 12.5, 25, 33.33, 50, 75, 100, 125, 150,
    ''' 200, 300 and 500 percent. Going up it doubles from 500 on, and going down it halves above
    ''' 999. The fit-to-width percentage dBaseZoom acts as an extra stop when it lies between the
    ''' current value and the next stop. The result is written into tbZoom, whose TextChanged
    ''' handler applies it.
    ''' </summary>
    Private Sub SetNextOrPreviousZoomValue(ByVal bGoUp As Boolean)

        Dim dZoom As Double = 0

        Dim dBaseZoom As Double = 0

        ' Nothing happens with empty zoom text or no document. In fit-to-width mode the text is
        ' "(auto)", which does not parse, so stepping starts from dBaseZoom.
        If Not String.IsNullOrEmpty(tbZoom.Text) AndAlso Not String.IsNullOrEmpty(msCurrentPDF) Then

            Try
                ' Fit-to-width as a percentage: an 817-wide viewer and a 1600-wide page give (817
                ' - 17) × 100 / 1600 = 50.
                dBaseZoom = (100 * ((TryCast(gContainer.Parent, ScrollViewer).ActualWidth - 17))) / imgImage.Source.Width
            Catch
            End Try

            Try
                If Not Double.TryParse(tbZoom.Text, dZoom) Then
                    dZoom = dBaseZoom
                End If
            Catch
            End Try

            If bGoUp Then

                Select Case True

                    ' Each stop has two cases. The first stops at dBaseZoom when it lies below the
                    ' stop and more than 0.01 above the current value; the second goes to the stop
                    ' itself. E.g. from 80 the result is 90 when dBaseZoom is 90, and 100 when
                    ' dBaseZoom is 110.
                    Case dZoom < 6.25 And dBaseZoom < 6.25 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 6.25 And dZoom < 6.25
                        dZoom = 6.25

                    Case dZoom < 12.5 And dBaseZoom < 12.5 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 12.5 And dZoom < 12.5
                        dZoom = 12.5

                    Case dZoom < 25 And dBaseZoom < 25 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 25 And dZoom < 25
                        dZoom = 25

                    Case dZoom < 33.33 And dBaseZoom < 33.33 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 33.33 And dZoom < 33.33
                        dZoom = 33.33

                    Case dZoom < 50 And dBaseZoom < 50 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 50 And dZoom < 50
                        dZoom = 50

                    Case dZoom < 75 And dBaseZoom < 75 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 75 And dZoom < 75
                        dZoom = 75

                    Case dZoom < 100 And dBaseZoom < 100 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 100 And dZoom < 100
                        dZoom = 100

                    Case dZoom < 125 And dBaseZoom < 125 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 125 And dZoom < 125
                        dZoom = 125

                    Case dZoom < 150 And dBaseZoom < 150 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 150 And dZoom < 150
                        dZoom = 150

                    Case dZoom < 200 And dBaseZoom < 200 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 200 And dZoom < 200
                        dZoom = 200

                    Case dZoom < 300 And dBaseZoom < 300 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 300 And dZoom < 300
                        dZoom = 300

                    Case dZoom < 500 And dBaseZoom < 500 And dZoom < (dBaseZoom - 0.01)
                        dZoom = dBaseZoom
                    Case dZoom < 500 And dZoom < 500
                        dZoom = 500

                    ' At 500 or more the value doubles, e.g. from 500 to 1000. From above 2500 the
                    ' result passes 5000, which tbZoom_TextChanged treats as out of range and
                    ' turns into fit-to-width.
                    Case Else
                        dZoom *= 2
                End Select

                ' Landing exactly on dBaseZoom empties the box. This selects fit-to-width mode
                ' instead of a fixed percentage with the same value.
                If dZoom = dBaseZoom Then
                    tbZoom.Text = String.Empty
                    RaiseEvent ZoomSettingChanged()
                Else
                    tbZoom.Text = Format(dZoom, "N2")
                    RaiseEvent ZoomSettingChanged()
                End If
            Else

                Select Case True

                    ' Values above 999 halve, e.g. from 2000 to 1000.
                    Case dZoom > 999
                        dZoom /= 2

                    ' Mirror of the upward cases: dBaseZoom is used when it lies above the stop
                    ' and more than 0.01 below the current value. E.g. from 180 the result is 160
                    ' when dBaseZoom is 160, and 150 when dBaseZoom is 140.
                    Case dZoom > 500 And dBaseZoom > 500 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 500 And dZoom > 500
                        dZoom = 500

                    Case dZoom > 300 And dBaseZoom > 300 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 300 And dZoom > 300
                        dZoom = 300

                    Case dZoom > 200 And dBaseZoom > 200 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 200 And dZoom > 200
                        dZoom = 200

                    Case dZoom > 150 And dBaseZoom > 150 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 150 And dZoom > 150
                        dZoom = 150

                    Case dZoom > 125 And dBaseZoom > 125 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 125 And dZoom > 125
                        dZoom = 125

                    Case dZoom > 100 And dBaseZoom > 100 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 100 And dZoom > 100
                        dZoom = 100

                    Case dZoom > 75 And dBaseZoom > 75 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 75 And dZoom > 75
                        dZoom = 75

                    Case dZoom > 50 And dBaseZoom > 50 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 50 And dZoom > 50
                        dZoom = 50

                    Case dZoom > 33.33 And dBaseZoom > 33.33 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 33.33 And dZoom > 33.33
                        dZoom = 33.33

                    Case dZoom > 25 And dBaseZoom > 25 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 25 And dZoom > 25
                        dZoom = 25

                    Case dZoom > 12.5 And dBaseZoom > 12.5 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    Case dZoom > 12.5 And dZoom > 12.5
                        dZoom = 12.5

                    Case dZoom > 6.25 And dBaseZoom > 6.25 And dZoom > (dBaseZoom + 0.01)
                        dZoom = dBaseZoom
                    ' Everything else, including values at or below 6.25, ends at the 6.25
                    ' minimum; e.g. 10 with dBaseZoom 5 gives 6.25.
                    Case Else
                        dZoom = 6.25

                End Select

                If dZoom = dBaseZoom Then
                    tbZoom.Text = String.Empty
                    RaiseEvent ZoomSettingChanged()
                Else
                    tbZoom.Text = Format(dZoom, "N2")
                    RaiseEvent ZoomSettingChanged()
                End If
            End If
        End If
    End Sub

    Private Sub gbtnPlus_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gbtnPlus.MouseLeftButtonUp
        SetNextOrPreviousZoomValue(True)
    End Sub

    Private Sub gbtnMinus_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gbtnMinus.MouseLeftButtonUp
        SetNextOrPreviousZoomValue(False)
    End Sub

    ''' <summary>
    ''' In fit-to-width mode a size change clears the zoom text. When this is an actual change, the
    ''' resulting TextChanged recomputes the page width for the new size.
    ''' </summary>
    Private Sub KHPDFViewer_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If mbFitToWidth Then
            tbZoom.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Keyboard navigation. Home or Ctrl+PageUp goes to the first page, End or Ctrl+PageDown to the
    ''' last, and PageUp and PageDown step one page. Each action marks the key handled and uses the
    ''' same batch check as btnNext_Click, based on the page after the current one, so any of them
    ''' can start dtShowMore instead of moving.
    ''' </summary>
    Private Sub HandleKey(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' A Ctrl press on its own is ignored, so Ctrl can serve as the modifier for the PageUp and
        ' PageDown handling below.
        If e.Key = Key.LeftCtrl OrElse e.Key = Key.RightCtrl Then
            Exit Sub
        End If

        Dim bGoEnd As Boolean = False
        Dim bGoStart As Boolean = False

        Dim bGoPageUp As Boolean = False
        Dim bGoPageDown As Boolean = False

        If e.Key = Key.End Then
            bGoEnd = True
        End If

        If e.Key = Key.PageDown Then
            ' GetKeyStates returns flags. Masking with Down tests whether a Ctrl key is held at
            ' the moment PageDown arrives.
            If (Keyboard.GetKeyStates(Key.LeftCtrl) And KeyStates.Down) > 0 Then
                bGoEnd = True
            ElseIf (Keyboard.GetKeyStates(Key.RightCtrl) And KeyStates.Down) > 0 Then
                bGoEnd = True
            Else
                bGoPageDown = True
            End If
        End If

        If e.Key = Key.Home Then
            bGoStart = True
        End If

        If e.Key = Key.PageUp Then
            If (Keyboard.GetKeyStates(Key.LeftCtrl) And KeyStates.Down) > 0 Then
                bGoStart = True
            ElseIf (Keyboard.GetKeyStates(Key.RightCtrl) And KeyStates.Down) > 0 Then
                bGoStart = True
            Else
                bGoPageUp = True
            End If
        End If

        If bGoStart Then
            e.Handled = True
            If moThread Is Nothing AndAlso dtShowMore Is Nothing Then
                If sbPage.Value + 1 > mnLastPage AndAlso sbPage.Value + 1 < mnPages Then
                    KillTimers()
                    Me.dtShowMore = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    Me.dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
                    Me.dtShowMore.Start()
                    Exit Sub
                End If
                ' Setting Value raises sbPage_ValueChanged, which shows the page. The button
                ' states and the one-based label are then refreshed to match.
                sbPage.Value = 0
                If sbPage.Value = sbPage.Maximum Then
                    btnNext.IsEnabled = False
                Else
                    btnNext.IsEnabled = True
                End If
                If sbPage.Value > 0 Then
                    btnPrevious.IsEnabled = True
                Else
                    btnPrevious.IsEnabled = False
                End If
                rPage.Text = (sbPage.Value + 1).ToString()
            End If
        End If

        If bGoPageUp Then
            e.Handled = True
            If moThread Is Nothing AndAlso dtShowMore Is Nothing Then
                If sbPage.Value + 1 > mnLastPage AndAlso sbPage.Value + 1 < mnPages Then
                    KillTimers()
                    Me.dtShowMore = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    Me.dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
                    Me.dtShowMore.Start()
                    Exit Sub
                End If
                ' Bounds are checked before the step, so PageUp on the first page leaves the value
                ' unchanged.
                If sbPage.Value > 0 Then
                    sbPage.Value = sbPage.Value - 1
                End If
                If sbPage.Value = sbPage.Maximum Then
                    btnNext.IsEnabled = False
                Else
                    btnNext.IsEnabled = True
                End If
                If sbPage.Value > 0 Then
                    btnPrevious.IsEnabled = True
                Else
                    btnPrevious.IsEnabled = False
                End If
                rPage.Text = (sbPage.Value + 1).ToString()
            End If
        End If

        If bGoEnd Then
            e.Handled = True
            If moThread Is Nothing AndAlso dtShowMore Is Nothing Then
                If sbPage.Value + 1 > mnLastPage AndAlso sbPage.Value + 1 < mnPages Then
                    KillTimers()
                    Me.dtShowMore = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    Me.dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
                    Me.dtShowMore.Start()
                    Exit Sub
                End If
                ' Jumps to the highest index the scroll bar allows, which LoadRemainingImages sets
                ' to the document's last page.
                sbPage.Value = sbPage.Maximum
                If sbPage.Value = sbPage.Maximum Then
                    btnNext.IsEnabled = False
                End If
                If sbPage.Value > 0 Then
                    btnPrevious.IsEnabled = True
                Else
                    btnPrevious.IsEnabled = False
                End If
                rPage.Text = (sbPage.Value + 1).ToString()
            End If
        End If

        If bGoPageDown Then
            e.Handled = True
            If moThread Is Nothing AndAlso dtShowMore Is Nothing Then
                If sbPage.Value + 1 > mnLastPage AndAlso sbPage.Value + 1 < mnPages Then
                    KillTimers()
                    Me.dtShowMore = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    Me.dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
                    Me.dtShowMore.Start()
                    Exit Sub
                End If
                ' PageDown stops at Maximum, so on the last page the value stays put and only the
                ' button states and label are refreshed.
                If sbPage.Value < sbPage.Maximum Then
                    sbPage.Value += 1
                End If
                If sbPage.Value = sbPage.Maximum Then
                    btnNext.IsEnabled = False
                End If
                If sbPage.Value > 0 Then
                    btnPrevious.IsEnabled = True
                Else
                    btnPrevious.IsEnabled = False
                End If
                rPage.Text = (sbPage.Value + 1).ToString()
            End If
        End If

    End Sub

End Class
