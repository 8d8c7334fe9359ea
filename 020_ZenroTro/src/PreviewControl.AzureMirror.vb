' Prepares document previews on a BackgroundWorker and hands the result back to the control.
' FetchAzureMirror runs as the DoWork handler. It finds the PreviewWorkerInfo registered for its
' worker in PreviewWorkerHelper.Workers, tries a local PDF conversion for msg/doc/docx/rtf files,
' and otherwise asks NetworkSecurity for a mirror URI. AzureMirrorFetched runs on completion: it
' unhooks both handlers, drops and disposes the worker, and calls PreviewFile when a URI was
' obtained. A NetworkSecurity.MirrorCreated event separately restarts a short DispatcherTimer that
' re-runs the pending preview.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports GarlaZo
Imports Vlc.DotNet.Wpf

Partial Public Class PreviewControl
    Inherits UserControl
#Region "Global Variables"
    ''' <summary>
    ''' mtMirrorCreated_Tick reads this to skip re-previewing when the current document is already
    ''' an https address.
    ''' </summary>
    Private msPreviewDoc As String = String.Empty
    Private msPreviewSource As String = String.Empty
    Private msPreviewOriginal As String = String.Empty
    Private msPreviewIMDocID As String = String.Empty
    Private msPreviewDocName As String = String.Empty
    Private msPreviewDocType As String = String.Empty
    Private msTempFolder As String = String.Empty
    Private msLastPreviewDoc As String = String.Empty
    Private mdLastPreviewTime As DateTime = DateTime.MinValue
    Public Property AutoShowNavigationButtons As Boolean = False
    Public Property ShowActionDetails As Boolean = False
    Public Property showCheckPreviewDocument As Boolean = False

    Private mbShowDockIcon As Boolean = True
    Private mbShowOpenIcon As Boolean = True
    Private mbShowPinIcon As Boolean = False
    Private mbPinned As Boolean = False

    Public Property PreviewTempSubfolder As String = "KHPTSF"

    ''' <summary>
    ''' Makes ForceReload one-shot: once set, later calls return at once until something clears it.
    ''' </summary>
    Private mbAlreadyForced As Boolean = False
    Private mbMustUseXPSViewer As Boolean = False
    Private mbMustUseClassicViewer As Boolean = False
    Private mbMustUseQuickViewer As Boolean = False

#End Region

#Region "Public Subs and Functions"


    ''' <summary>
    ''' Runs on the worker thread, so every UI change goes through Dispatcher.Invoke. A sender that
    ''' is not a BackgroundWorker hides the not-found panel, while an unregistered worker shows it.
    ''' </summary>
    Public Sub FetchAzureMirror(ByVal sender As Object, ByVal e As EventArgs)
        Dim oWorkerInfo As PreviewWorkerInfo = Nothing
        Try
            Dim oBGWorker As BackgroundWorker = Nothing
            oBGWorker = TryCast(sender, BackgroundWorker)
            If (oBGWorker Is Nothing) Then
                Me.Dispatcher.Invoke(Sub() Me.gNotFound.Visibility = Visibility.Collapsed)
                Exit Sub
            End If
            Try
                ' Detaching here keeps the same worker from running this handler again if it is
                ' started a second time.
                RemoveHandler oBGWorker.DoWork, AddressOf FetchAzureMirror
            Catch
            End Try
            If (PreviewWorkerHelper.Workers.ContainsKey(oBGWorker) = False) Then
                Me.Dispatcher.Invoke(Sub() Me.gNotFound.Visibility = Visibility.Visible)
                Exit Sub
            End If
            oWorkerInfo = PreviewWorkerHelper.Workers(oBGWorker)
        Catch
        End Try
        ' Any exception during lookup is swallowed and leaves oWorkerInfo empty, so the user sees
        ' the not-found panel instead.
        If (oWorkerInfo Is Nothing) Then
            Try
                Me.Dispatcher.Invoke(Sub() Me.rDocName.Text = String.Empty)
            Catch ex As Exception
                Me.Dispatcher.Invoke(Sub() Me.rDocName.Text = "Unknown")
            End Try
            Me.Dispatcher.Invoke(Sub() Me.gNotFound.Visibility = Visibility.Visible)
            Exit Sub
        End If
        ' Word, RTF and mail files are first copied to the temp folder and converted to PDF. For
        ' example, a type of "DOCX" lowercases to "docx" and takes this branch. A failed copy, a
        ' failed conversion or an exception falls through to the mirror path below.
        Select Case oWorkerInfo.sPreviewDocType.ToLower
            Case "msg", "doc", "docx", "rtf"
                Try
                    Dim sDocument As String = System.IO.Path.GetTempPath
                    sDocument = NetworkSecurity.FileCopyToFolder2(oWorkerInfo.nPreviewTrackReference, 0, sDocument)
                    If (System.IO.File.Exists(sDocument) = True) Then
                        Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDFForQuickPreview(sDocument, System.IO.Path.GetDirectoryName(sDocument), "Preview", True)
                        If (oResult.Response = LanneVan.Pose.ConverterResponse.ok) Then
                            Dim oPDFURI As New Uri(oResult.ConvertedFile)
                            ' The worker info is rewritten to describe the local PDF, with the
                            ' track reference cleared and the type set to "PDF".
                            ' AzureMirrorFetched then previews the converted file, and the early
                            ' exit skips mirror creation.
                            oWorkerInfo.oURI = oPDFURI
                            oWorkerInfo.nPreviewTrackReference = 0
                            oWorkerInfo.sPreviewDocType = "PDF"
                            oWorkerInfo.sPreviewDoc = oResult.ConvertedFile
                            Exit Sub
                        End If
                    End If
                Catch
                End Try
        End Select
        ' The mirror is created first and then its URI is requested. The URI is stored even when
        ' it is Nothing, because AzureMirrorFetched uses it to decide whether to preview.
        NetworkSecurity.FileCreateAzureMirror(oWorkerInfo.nPreviewTrackReference, Nothing)
        Dim oURI As Uri = NetworkSecurity.FileAzureMirror(oWorkerInfo.nPreviewTrackReference, True)
        oWorkerInfo.oURI = oURI
        If (oURI Is Nothing) Then
            Try
                Me.Dispatcher.Invoke(Sub() Me.rDocName.Text = String.Empty)
            Catch ex As Exception
                Me.Dispatcher.Invoke(Sub() Me.rDocName.Text = "Unknown")
            End Try
            Me.Dispatcher.Invoke(Sub() Me.gNotFound.Visibility = Visibility.Visible)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Completion handler. Removing the worker from the dictionary before disposing it stops any
    ''' later lookup from finding a disposed worker. PreviewFile runs only when one of the two fetch
    ''' paths set oURI.
    ''' </summary>
    Public Sub AzureMirrorFetched(ByVal sender As Object, ByVal e As EventArgs)
        Dim oWorkerInfo As PreviewWorkerInfo = Nothing
        Try
            Dim oBGWorker As BackgroundWorker = Nothing
            oBGWorker = TryCast(sender, BackgroundWorker)
            If (oBGWorker Is Nothing) Then
                Exit Sub
            End If
            Try
                RemoveHandler oBGWorker.DoWork, AddressOf FetchAzureMirror
            Catch
            End Try
            Try
                RemoveHandler oBGWorker.RunWorkerCompleted, AddressOf AzureMirrorFetched
            Catch
            End Try
            If (PreviewWorkerHelper.Workers.ContainsKey(oBGWorker) = False) Then
                Exit Sub
            End If
            oWorkerInfo = PreviewWorkerHelper.Workers(oBGWorker)
            PreviewWorkerHelper.Workers.Remove(oBGWorker)
            oBGWorker.Dispose()
        Catch
        End Try
        If (oWorkerInfo IsNot Nothing AndAlso oWorkerInfo.oURI IsNot Nothing) Then
            PreviewFile(oWorkerInfo.sPreviewDocName, oWorkerInfo.sPreviewDoc, oWorkerInfo.sPreviewDocType, oWorkerInfo.sPreviewIMDocID, oWorkerInfo.nPreviewTrackReference)
        End If
    End Sub

    ''' <summary>
    ''' Called through the PreviewWorkerHelper.RemoveWorker event. It only detaches the handlers and
    ''' leaves the dictionary entry and the worker itself untouched.
    ''' </summary>
    Public Sub RemoveWorker(ByVal oBGWorker As BackgroundWorker)
        RemoveHandler oBGWorker.DoWork, AddressOf FetchAzureMirror
        RemoveHandler oBGWorker.RunWorkerCompleted, AddressOf AzureMirrorFetched
    End Sub


    ''' <summary>
    ''' Any existing preview timer is stopped and replaced by a new 500 ms WinForms timer, so only
    ''' one timer is ever live.
    ''' </summary>
    Public Sub ForceReload()
        If (mbAlreadyForced = True) Then
            Exit Sub
        End If
        mbAlreadyForced = True
        If (mdtPreviewTimer IsNot Nothing) Then
            mdtPreviewTimer.Stop()
            mdtPreviewTimer = Nothing
        End If
        mdtPreviewTimer = New System.Windows.Forms.Timer()
        mdtPreviewTimer.Interval = 500
        mdtPreviewTimer.Start()
    End Sub

#End Region

    Sub New()

        ' The temp folder is created before InitializeComponent, and the Dispatcher is captured so
        ' code off the UI thread can reach it later.
        msTempFolder = ZenroTro.Globals.CreateATempFolder(False)

        ' This call is required by the designer.
        InitializeComponent()
        moDispatcher = Me.Dispatcher

        AddHandler PreviewWorkerHelper.RemoveWorker, AddressOf RemoveWorker
        oDocViewer.AddHandler(System.Windows.Documents.Hyperlink.RequestNavigateEvent, New RoutedEventHandler(AddressOf link_requestnavigate))

        ' Add any initialization after the InitializeComponent() call.
        AddHandler GarlaZo.NetworkSecurity.MirrorCreated, AddressOf MirrorCreated
        ' The timer is created idle; only MirrorCreated starts it.
        mtMirrorCreated = New DispatcherTimer()
        Try
            mtMirrorCreated.Stop()
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Does nothing unless a preview is pending in moThreadPreview. The pending values travel in
    ''' the timer's Tag, and the timer fires 100 ms later.
    ''' </summary>
    Private Sub MirrorCreated()
        If (moThreadPreview IsNot Nothing) Then
            mtMirrorCreated.Interval = TimeSpan.FromMilliseconds(100)
            mtMirrorCreated.Tag = moThreadPreview
            mtMirrorCreated.Start()
        End If
    End Sub
    ''' <summary>
    ''' The Tag is cleared on the first tick, so any later tick returns early. On the early exits
    ''' below the timer is not stopped, but its further ticks do nothing.
    ''' </summary>
    Private Sub mtMirrorCreated_Tick(sender As Object, e As EventArgs) Handles mtMirrorCreated.Tick
        Dim oPreview As PreviewValues = Nothing
        Try
            If (mtMirrorCreated IsNot Nothing) Then
                Try
                    oPreview = TryCast(mtMirrorCreated.Tag, PreviewValues)
                Catch
                End Try
            End If
            If (oPreview Is Nothing) Then
                Exit Sub
            End If
            mtMirrorCreated.Tag = Nothing

            If (String.IsNullOrEmpty(msPreviewDoc) = False) Then
                'Lets make sure this isnt already an azure mirror
                If msPreviewDoc.IndexOf("https://", 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            mtMirrorCreated.Stop()

            PreviewFile(oPreview.msPreviewDocName, oPreview.msPreviewDoc, oPreview.msType, oPreview.msPreviewIMDocID, oPreview.mnTrackReference)
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Only absolute http, https and mailto links are handed to the shell; relative links and other
    ''' schemes are ignored. A failure to launch is swallowed so a bad link cannot break the viewer.
    ''' </summary>
    Private Sub link_requestnavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        If (e Is Nothing) OrElse (e.Uri Is Nothing) Then
            Exit Sub
        End If
        If (e.Uri.IsAbsoluteUri = False) Then
            Exit Sub
        End If
        If (Not String.Equals(e.Uri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)) AndAlso
           (Not String.Equals(e.Uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)) AndAlso
           (Not String.Equals(e.Uri.Scheme, Uri.UriSchemeMailto, StringComparison.OrdinalIgnoreCase)) Then
            Exit Sub
        End If
        Try
            System.Diagnostics.Process.Start(e.Uri.AbsoluteUri)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checks whether a file URI points at an existing local file after trimming a fragment or
    ''' percent-escaped tail off the extension. Any failure to read the path or extension returns
    ''' False.
    ''' </summary>
    Private Function URIFileExists(ByVal oURI As Uri) As Boolean
        Dim sPath As String = String.Empty
        Try
            sPath = oURI.LocalPath
        Catch
            Return False
        End Try
        If (String.IsNullOrEmpty(sPath)) Then
            Return False
        End If
        Dim sExt As String = String.Empty
        Try
            sExt = System.IO.Path.GetExtension(sPath)
        Catch
            Return False
        End Try
        Try
            ' Strips the extension from the path; if it cannot be removed, the full path is kept
            ' and the extension is appended again below.
            sPath = sPath.Substring(0, sPath.Length - sExt.Length)
        Catch
        End Try
        ' The tail is cut at whichever of '#' or '%' comes first. For example, ".pdf#page%201" has
        ' '#' at 4 and '%' at 9, so ".pdf" is kept and "C:\d\a.pdf" is checked. ".pdf%23x" has no
        ' '#', so it is cut at '%' to ".pdf".
        If ((sExt.IndexOf("%") > -1) And (sExt.IndexOf("#") > -1) And (sExt.IndexOf("#") < sExt.IndexOf("%"))) Then
            sPath &= sExt.Substring(0, sExt.IndexOf("#"))
        ElseIf (sExt.IndexOf("%") > -1) Then
            sPath &= sExt.Substring(0, sExt.IndexOf("%"))
        ElseIf (sExt.IndexOf("#") > -1) Then
            sPath &= sExt.Substring(0, sExt.IndexOf("#"))
        Else
            sPath &= sExt
        End If
        Try
            Return System.IO.File.Exists(sPath)
        Catch
            Return False
        End Try
    End Function
End Class
