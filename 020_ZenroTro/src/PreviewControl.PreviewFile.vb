' Shows one document in the preview control by choosing a viewer from the document type and the
' preview's source. First it may convert a non-PDF to PDF. It then resets the search box, timers
' and flags, builds a unique destination path in the control's temp folder, and works out a
' missing type from the file content before calling itself again. Repeat calls for the same path
' within a second are ignored. Media, images, PDFs and office-type files are tried in an embedded
' browser by URI, and media can also play in VLC. Anything not handled falls through to a copy
' thread that is created unstarted and stored in a 300 ms timer's Tag, with state shared through
' fields such as msPreviewDoc, msLastPreviewDoc and the timer fields.
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Forms
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Web
Imports Vlc.DotNet
Imports System.Windows.Forms.Integration
Imports System.Net.Http
Imports System.Threading.Thread
Imports KHWPFPDFViewer.PDFViewer
Imports GarlaZo
Imports KHWPFPDFViewer
Imports LanneVan

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable


#Region "Public Subs"
    ''' <summary>
    ''' The arguments are the display name, the source file path (may be empty when only
    ''' sPreviewIMDocID is known), the type as a bare extension such as "pdf", and a track reference
    ''' where 0 means a local file. Most exits come from a type branch that has shown the document.
    ''' Otherwise control reaches the copy-thread setup at the end.
    ''' </summary>
    Public Sub PreviewFile(ByVal sPreviewDocName As String, ByVal sPreviewDoc As String, ByVal sPreviewDocType As String, ByVal sPreviewIMDocID As String, ByVal nPreviewTrackReference As Integer)

        ' Clears the background-preview request from any earlier call; only the office-type branch
        ' with no mirror URI fills it again.
        moThreadPreview = Nothing

        If Not String.IsNullOrEmpty(sPreviewDoc) Then

            ' When the classic viewer is required, every non-PDF local file is first converted to
            ' PDF in a shared KHCapture folder under the system temp path. PDFs skip this step.
            If Me.MustUseClassicViewer AndAlso If(sPreviewDocType, "").ToLower() <> "pdf" Then

                Dim oPoseResult As LanneVan.ConverterResult = Nothing
                Try
                    Dim sTempPath As String = Path.Combine(Path.GetTempPath(), "KHCapture")
                    If Not Directory.Exists(sTempPath) Then
                        Directory.CreateDirectory(sTempPath)
                    End If

                    ' Conversion runs only for local files (track reference 0), so oPoseResult
                    ' stays Nothing for tracked documents.
                    If nPreviewTrackReference = 0 Then
                        oPoseResult = LanneVan.Pose.ConvertToPDF(sPreviewDoc, sTempPath)
                    End If

                    ' If no conversion ran, or it threw or reported a response other than ok, the
                    ' Catch or the skipped If leaves the original path and type in place.
                    If oPoseResult.Response = LanneVan.Pose.ConverterResponse.ok Then
                        sPreviewDoc = oPoseResult.ConvertedFile
                        sPreviewDocType = "PDF"
                    End If

                Catch
                    'do nothing, just keep using the original document
                End Try

            End If
        End If


        ' Per-preview state is reset here so nothing from the previous document carries over.
        gPreviewNotPossible.Visibility = Visibility.Collapsed

        msPreviewOriginal = String.Empty

        mbAlreadyForced = False

        ' Rebuilds the search box from SearchText. Blank entries are skipped, entries are joined
        ' by single spaces, and an entry containing a space is wrapped in double quotes, so
        ' {"tax", " ", "annual report"} becomes tax "annual report".
        If Me.SearchText Is Nothing Then
            Me.txtSearchInDoc.Text = ""
        Else
            If Me.SearchText.Count = 0 Then
                Me.txtSearchInDoc.Text = ""
            Else
                Me.txtSearchInDoc.Text = ""

                For Each sOneWord As String In Me.SearchText
                    If sOneWord.Trim = "" Then Continue For

                    If Me.txtSearchInDoc.Text <> "" Then
                        Me.txtSearchInDoc.Text += " "
                    End If

                    If sOneWord.IndexOf(" ") > -1 Then
                        Me.txtSearchInDoc.Text += """" + sOneWord + """"
                    Else
                        Me.txtSearchInDoc.Text += sOneWord
                    End If
                Next


            End If
        End If

        ' Each step of stopping and dropping the previous preview timer is guarded on its own, so
        ' a failure in Stop does not keep the reference from being cleared.
        If mdtPreviewTimer IsNot Nothing Then
            Try
                mdtPreviewTimer.Stop()
            Catch

            End Try
            Try
                mdtPreviewTimer.Enabled = False
            Catch
            End Try
            Try
                mdtPreviewTimer = Nothing
            Catch

            End Try
        End If

        Clear()

        ' The temp folder is created once per control and reused by later previews.
        If String.IsNullOrEmpty(msTempFolder) Then
            msTempFolder = Globals.CreateATempFolder(False)
        End If


        Dim sDestFilePath As String
        ' With neither a source path nor a document ID there is nothing to preview, so the control
        ' is cleared and the call ends.
        If String.IsNullOrEmpty(sPreviewDoc) And String.IsNullOrEmpty(sPreviewIMDocID) Then
            Clear()
            Return
        End If

        ' Every destination name starts with the current tick count and an underscore, so repeated
        ' previews of the same file get different paths. Without a source path the sanitised
        ' display name plus the type forms the rest, e.g. "<ticks>_Report.docx".
        If String.IsNullOrEmpty(sPreviewDoc) Then

            sDestFilePath = Path.Combine(msTempFolder, DateTime.Now.Ticks.ToString() & "_" & Globals.MakeFilePathEvenSafer(sPreviewDocName) & "." & sPreviewDocType)
        Else
            Dim sPreviewDocFileName As String = String.Empty
            ' Path.GetFileName can throw on a path with invalid characters. The retry uses the
            ' sanitised path, and if that also fails the name is empty, giving just "<ticks>_".
            Try
                sPreviewDocFileName = Path.GetFileName(sPreviewDoc)
            Catch
                Try
                    sPreviewDocFileName = Path.GetFileName(Globals.MakeFilePathEvenSafer(sPreviewDoc))
                Catch

                End Try
            End Try
            sDestFilePath = Path.Combine(msTempFolder, DateTime.Now.Ticks.ToString() & "_" & sPreviewDocFileName)
        End If

        ' Destination paths are capped at 200 characters before the extension is added. Example: a
        ' 230-character path for a local .pdf is rebuilt from the name without extension, cut to
        ' 200 characters, and ".pdf" is appended, giving 204.
        If sDestFilePath.Length > 200 Then
            If String.IsNullOrEmpty(sPreviewDoc) Then
                sDestFilePath = Path.Combine(msTempFolder, DateTime.Now.Ticks.ToString() & "_" & Globals.MakeFilePathEvenSafer(sPreviewDocName))
                If sDestFilePath.Length > 200 Then
                    ' For a document with no source path, the sanitised name is rebuilt without
                    ' the type, cut to 200 characters if needed, and then given "." plus the type.
                    sDestFilePath = sDestFilePath.Substring(0, 200) & "." & sPreviewDocType
                Else
                    sDestFilePath += "." & sPreviewDocType
                End If
            Else
                Dim sPreviewDocFileName As String = String.Empty
                Dim sPreviewDocExtension As String = String.Empty
                ' The name and extension are taken separately so the extension survives the cut.
                ' Each falls back to the sanitised path if the raw one throws.
                Try
                    sPreviewDocFileName = Path.GetFileNameWithoutExtension(sPreviewDoc)

                Catch
                    Try
                        sPreviewDocFileName = Path.GetFileNameWithoutExtension(Globals.MakeFilePathEvenSafer(sPreviewDoc))
                    Catch

                    End Try
                End Try
                Try
                    sPreviewDocExtension = Path.GetExtension(sPreviewDoc)
                Catch
                    Try
                        sPreviewDocExtension = Path.GetExtension(Globals.MakeFilePathEvenSafer(sPreviewDoc))
                    Catch

                    End Try
                End Try
                sDestFilePath = Path.Combine(msTempFolder, DateTime.Now.Ticks.ToString() & "_" & sPreviewDocFileName)
                If sDestFilePath.Length > 200 Then
                    sDestFilePath = sDestFilePath.Substring(0, 200) + sPreviewDocExtension
                Else
                    sDestFilePath += Path.GetExtension(sPreviewDoc)
                End If
            End If
        End If

        ' With no type known, the type is inferred from the file content. The file's MIME type is
        ' mapped to an extension, and the source is copied into the temp folder under that
        ' extension, overwriting any copy already there.
        If String.IsNullOrEmpty(sPreviewDocType) Then

            If Not Directory.Exists(msTempFolder) Then
                Directory.CreateDirectory(msTempFolder)
            End If


            Dim sMIMEType As String = GarlaZo.NetworkSecurity.GetMimeFromFile(sPreviewDoc)
            Dim sExtension As String = String.Empty
            sExtension = GarlaZo.NetworkSecurity.GetExtensionForMimeType(sMIMEType)
            If Not String.IsNullOrEmpty(sExtension) Then
                File.Copy(sPreviewDoc, Path.Combine(msTempFolder, Path.GetFileNameWithoutExtension(sPreviewDoc) + sExtension), True)
            Else
                sExtension = ".txt"

                Dim sTextFile As String = Path.Combine(msTempFolder, Path.GetFileNameWithoutExtension(sPreviewDoc) + sExtension)
                If File.Exists(sTextFile) Then
                    Try
                        File.SetAttributes(sTextFile, FileAttributes.Normal)
                        File.Delete(sTextFile)
                    Catch
                    End Try
                End If

                If Not File.Exists(sTextFile) Then
                    Try
                        File.WriteAllText(sTextFile, "File " + Path.GetFileName(sPreviewDoc) + " could not be found")
                    Catch
                        ' If the per-name placeholder cannot be written, a fixed notfound.txt is
                        ' written and previewed instead. The recursive call has a type of "txt",
                        ' so it does not return to this branch.
                        sTextFile = Path.Combine(msTempFolder, "notfound.txt")
                        If File.Exists(sTextFile) Then
                            Try
                                File.SetAttributes(sTextFile, FileAttributes.Normal)
                                File.Delete(sTextFile)
                            Catch
                            End Try
                        End If
                        File.WriteAllText(sTextFile, "File " + Path.GetFileName(sPreviewDoc) + " could not be found")
                        sPreviewDoc = sTextFile
                        sPreviewDocType = "txt"
                        sDestFilePath += sExtension
                        PreviewFile(sPreviewDocName, sPreviewDoc, sPreviewDocType, sPreviewIMDocID, 0)
                        Return
                    End Try

                End If
            End If

            ' The call restarts with the temp copy and the inferred type, e.g. ".pdf" becomes
            ' "PDF", and the track reference set to 0 so the copy is handled as a local file.
            sPreviewDoc = Path.Combine(msTempFolder, Path.GetFileNameWithoutExtension(sPreviewDoc) + sExtension)
            sPreviewDocType = sExtension.Replace(".", "").ToUpper()
            sDestFilePath += sExtension

            PreviewFile(sPreviewDocName, sPreviewDoc, sPreviewDocType, sPreviewIMDocID, 0)
            Return
        End If

        ' Documents of type FOL get an .html destination path.
        If String.IsNullOrEmpty(sPreviewDocType) Then
            sDestFilePath += ".html"
        Else
            If sPreviewDocType.ToLower() = "fol" Then
                sDestFilePath += ".html"
            End If
        End If

        ' msPreviewDoc starts as the temp destination; the browser branches below replace it with
        ' a URI string.
        msPreviewDoc = sDestFilePath

        ' Throttle: the rest runs only on the first call, when at least one second has passed
        ' since the last accepted call, or when the destination differs. The destination embeds
        ' the tick count, so the path check passes once the clock has moved on.
        If mdLastPreviewTime = Nothing OrElse DateDiff(DateInterval.Second, mdLastPreviewTime, Date.Now) >= 1 OrElse msPreviewDoc <> msLastPreviewDoc Then
            mdLastPreviewTime = Date.Now
            msLastPreviewDoc = msPreviewDoc

            ' Only the reference to the earlier copy thread is dropped here.
            If moCopyDocThread IsNot Nothing Then moCopyDocThread = Nothing

            ' oParams carries the source, destination, track reference, type and version 0 into
            ' the copy thread built at the end. Browser branches update its msPreviewDoc before
            ' they return.
            Dim oParams As New PreviewValues

            ' These fields keep the current request for later use by other members of the control.
            msPreviewSource = sPreviewDoc
            msPreviewIMDocID = sPreviewIMDocID
            msPreviewDocName = sPreviewDocName
            msPreviewDocType = sPreviewDocType
            mnPreviewTrackReference = nPreviewTrackReference

            oParams.msPreviewSource = sPreviewDoc
            oParams.msPreviewDoc = msPreviewDoc
            oParams.mnTrackReference = nPreviewTrackReference
            oParams.mnVersion = 0
            oParams.msType = sPreviewDocType


            ' The previous five-second timer is stopped and disposed before a new one is created
            ' further down.
            If mtEnoughAlready IsNot Nothing Then
                Try
                    mtEnoughAlready.Stop()
                Catch

                End Try
                Try
                    mtEnoughAlready.Dispose()
                Catch

                End Try
            End If

            ' If VLC is still playing, a stop is queued on the thread pool. Each Invoke of the
            ' empty action at Render priority waits until the dispatcher has processed queued work
            ' of that priority or higher, with a 300 ms sleep in between to let the stop take
            ' effect before new media loads.
            If vlcPlayer.SourceProvider.MediaPlayer IsNot Nothing Then
                If vlcPlayer.SourceProvider.MediaPlayer.IsPlaying Then
                    ThreadPool.QueueUserWorkItem(AddressOf StopPlaying)
                    Me.Dispatcher.Invoke(New Action(AddressOf DummySub), DispatcherPriority.Render)
                    Thread.Sleep(300)
                    Me.Dispatcher.Invoke(New Action(AddressOf DummySub), DispatcherPriority.Render)
                End If
            End If

            ' Each Case tries to show the document directly and leaves the method on success. When
            ' a step fails, control reaches End Select and the copy-thread fallback below.
            Select Case sPreviewDocType.ToUpper()
                Case "MP4",
                    "MPG",
                    "MPEG",
                    "MPE",
                    "MPV",
                    "M4P",
                    "M4V",
                    "AVI",
                    "WMV",
                    "MOV",
                    "QT",
                    "FLV",
                    "SWF",
                    "MKV",
                    "MP3",
                    "WAV",
                    "FLAC",
                    "3GP",
                    "WMA",
                    "OGG",
                    "M4A"

                    ' For a tracked document the URI comes from FileGetURI. A local file is turned
                    ' into a file URI, and the cloud-storage flag is forced off because the file
                    ' is not in cloud storage. Any exception leaves the URI as Nothing, which
                    ' skips both browser and VLC playback.
                    Dim bUseCloudStorage As Boolean = GarlaZo.NetworkSecurity.UseAzureBlobStorage
                    Dim oVideoURI As Uri = Nothing
                    Try
                        If nPreviewTrackReference <> 0 Then
                            oVideoURI = GarlaZo.NetworkSecurity.FileGetURI(nPreviewTrackReference, 0, 5)
                        Else
                            bUseCloudStorage = False
                            oVideoURI = New Uri(sPreviewDoc)
                        End If
                    Catch

                    End Try

                    If oVideoURI IsNot Nothing Then


                        ' Browser playback is tried first when MyHTML5Supported is set. The second
                        ' Navigate argument is the inverse of the cloud-storage flag.
                        If MyHTML5Supported Then
                            Select Case sPreviewDocType.ToUpper()
                                Case "MP4",
                                    "MPG",
                                    "MPEG",
                                    "MPE",
                                    "MPV",
                                    "M4P",
                                    "M4V"

                                    ' A URI that cannot give an absolute form is replaced by
                                    ' about:blank.
                                    Try
                                        msPreviewDoc = oVideoURI.AbsoluteUri()
                                    Catch
                                        msPreviewDoc = "about:blank"
                                    End Try
                                    oParams.msPreviewDoc = msPreviewDoc

                                    Dim oBrowser As WPFBrowser = Nothing
                                    Try
                                        oBrowser = Me.NewBrowser()
                                    Catch

                                    End Try
                                    If oBrowser IsNot Nothing Then
                                        oBrowser.NavigateToMP4(msPreviewDoc, Not bUseCloudStorage)
                                        oBrowser.Margin = New Thickness(1)
                                        gPreview.Children.Add(oBrowser)

                                        ' Leaving here skips the 5-second timer and the copy
                                        ' thread. If no browser could be created, control goes on
                                        ' to the VLC attempt below.
                                        Exit Sub
                                    End If
                                ' OGG uses its own browser call, yet in the VLC fallback below it
                                ' is shown with the audio view.
                                Case "OGG"
                                    Try
                                        msPreviewDoc = oVideoURI.AbsoluteUri()
                                    Catch
                                        msPreviewDoc = "about:blank"
                                    End Try
                                    oParams.msPreviewDoc = msPreviewDoc

                                    Dim oBrowser As WPFBrowser = Nothing
                                    Try
                                        oBrowser = Me.NewBrowser()
                                    Catch

                                    End Try
                                    If oBrowser IsNot Nothing Then
                                        oBrowser.NavigateToOGG(msPreviewDoc, Not bUseCloudStorage)
                                        oBrowser.Margin = New Thickness(1)
                                        gPreview.Children.Add(oBrowser)

                                        Exit Sub
                                    End If
                                Case "MP3",
                                    "WAV",
                                    "FLAC",
                                    "3GP",
                                    "WMA",
                                    "M4A"

                                    Try
                                        msPreviewDoc = oVideoURI.AbsoluteUri()
                                    Catch
                                        msPreviewDoc = "about:blank"
                                    End Try
                                    oParams.msPreviewDoc = msPreviewDoc

                                    Dim oBrowser As WPFBrowser = Nothing
                                    Try
                                        oBrowser = Me.NewBrowser()
                                    Catch

                                    End Try
                                    If oBrowser IsNot Nothing Then
                                        oBrowser.NavigateToAudio(msPreviewDoc, Not bUseCloudStorage)
                                        oBrowser.Margin = New Thickness(1)
                                        gPreview.Children.Add(oBrowser)

                                        Exit Sub
                                    End If

                            End Select
                        End If


                        ' The VLC player is created once, from the system install folder that
                        ' matches the process bitness. If VLC is not installed there, MediaPlayer
                        ' stays Nothing and the document goes to the copy-thread fallback.
                        If vlcPlayer.SourceProvider.MediaPlayer Is Nothing Then
                            Dim oSysVLCPath As IO.DirectoryInfo
                            If Environment.Is64BitProcess Then
                                oSysVLCPath = New IO.DirectoryInfo("C:\Program Files\VideoLAN\VLC")
                            Else
                                oSysVLCPath = New IO.DirectoryInfo("C:\Program Files (x86)\VideoLAN\VLC")
                            End If
                            If oSysVLCPath.Exists Then
                                vlcPlayer.SourceProvider.CreatePlayer(oSysVLCPath)
                            End If

                        End If
                        If vlcPlayer.SourceProvider.MediaPlayer IsNot Nothing Then
                            Try
                                ' PlayURI is queued without a state object, so the URI is placed
                                ' in moURIToPlay before the work item is queued.
                                moURIToPlay = oVideoURI
                                ThreadPool.QueueUserWorkItem(AddressOf Me.PlayURI)
                                ' The other viewers and the not-found and timed-out panels are
                                ' hidden so that only the multimedia grid shows.
                                Me.oEvlavelViewer.Visibility = Windows.Visibility.Collapsed
                                Me.oDocViewer.Visibility = Windows.Visibility.Collapsed
                                Me.gNotFound.Visibility = Windows.Visibility.Collapsed
                                Me.gTimedOut.Visibility = Windows.Visibility.Collapsed
                                Me.gMultiMedia.Visibility = Windows.Visibility.Visible

                                ' Audio types show the audio panel and hide the video surface;
                                ' every other media type does the reverse.
                                Select Case sPreviewDocType.ToUpper()
                                    Case "MP3",
                                         "WAV",
                                         "FLAC",
                                         "3GP",
                                         "WMA",
                                         "OGG",
                                         "M4A"
                                        Me.vlcAudio.Visibility = Windows.Visibility.Visible
                                        Me.vlcPlayer.Visibility = Windows.Visibility.Collapsed
                                    Case Else
                                        Me.vlcAudio.Visibility = Windows.Visibility.Collapsed
                                        Me.vlcPlayer.Visibility = Windows.Visibility.Visible
                                End Select
                                Exit Sub
                            Catch

                            End Try
                        End If
                    End If

                Case "JPG",
                    "JPEG",
                    "BMP",
                    "PNG",
                    "WEBP"

                    ' Images are shown only through the browser. With no URI, or no browser,
                    ' control falls through to the copy thread.
                    Dim bUseCloudStorage As Boolean = GarlaZo.NetworkSecurity.UseAzureBlobStorage
                    If MyHTML5Supported Then
                        Dim oImageURI As Uri = Nothing
                        Try
                            If nPreviewTrackReference <> 0 Then
                                oImageURI = GarlaZo.NetworkSecurity.FileGetURI(nPreviewTrackReference, 0, 5)
                            Else
                                bUseCloudStorage = False
                                oImageURI = New Uri(sPreviewDoc)
                            End If
                        Catch

                        End Try

                        Dim sImageURI As String = msPreviewDoc
                        Try
                            If oImageURI IsNot Nothing Then
                                sImageURI = oImageURI.AbsoluteUri()
                            Else
                                sImageURI = "about:blank"
                            End If
                        Catch
                            sImageURI = "about:blank"
                        End Try

                        ' about:blank marks a URI that could not be used, and Exit Select sends
                        ' the image to the fallback path.
                        If sImageURI = "about:blank" Then
                            Exit Select
                        End If

                        msPreviewDoc = sImageURI


                        oParams.msPreviewDoc = msPreviewDoc

                        Dim oImageBrowser As WPFBrowser = Nothing
                        Try
                            oImageBrowser = Me.NewBrowser()
                        Catch

                        End Try
                        If oImageBrowser IsNot Nothing Then
                            oImageBrowser.NavigateToImage(msPreviewDoc, Not bUseCloudStorage)
                            oImageBrowser.Margin = New Thickness(1)
                            gPreview.Children.Add(oImageBrowser)

                            Exit Sub
                        End If
                    End If

                ' PDFs check HTML5Supported rather than MyHTML5Supported.
                Case "PDF"

                    Dim bUseCloudStorage As Boolean = GarlaZo.NetworkSecurity.UseAzureBlobStorage

                    If HTML5Supported Then

                        Dim sMIMEType As String = String.Empty
                        Try
                            sMIMEType = "application/pdf"
                        Catch ex As Exception
                            'do nothing
                        End Try

                        If sMIMEType = "application/pdf" Then

                            Dim oURI As Uri = Nothing
                            Try
                                If nPreviewTrackReference <> 0 Then
                                    oURI = GarlaZo.NetworkSecurity.FileGetURI(nPreviewTrackReference, 0, 5)
                                Else
                                    bUseCloudStorage = False
                                    oURI = New Uri(sPreviewDoc)
                                End If
                            Catch

                            End Try
                            Dim sURI As String = msPreviewDoc
                            Try
                                ' When mbMustUseXPSViewer is set the browser is skipped even with
                                ' a valid URI, so the PDF goes to the copy-thread path.
                                If oURI IsNot Nothing And Not mbMustUseXPSViewer Then
                                    sURI = oURI.AbsoluteUri()
                                Else
                                    sURI = "about:blank"
                                End If
                            Catch
                                sURI = "about:blank"
                            End Try

                            If sURI = "about:blank" Then
                                Exit Select
                            End If

                            msPreviewDoc = sURI


                            oParams.msPreviewDoc = msPreviewDoc

                            Dim oBrowser As WPFBrowser = Nothing
                            Try
                                oBrowser = Me.NewBrowser()
                            Catch

                            End Try
                            If oBrowser IsNot Nothing Then
                                oBrowser.NavigateToPDF(msPreviewDoc, Not bUseCloudStorage)
                                oBrowser.Margin = New Thickness(1)
                                gPreview.Children.Add(oBrowser)

                                Return
                            End If

                        End If

                    End If
                ' Office, mail, text, archive and TIFF types are shown through a browser only for
                ' tracked documents; local files of these types go straight to the fallback.
                Case "MSG",
            "EML",
            "DOCX",
            "DOC",
            "DOCM",
            "ODT",
            "XLSX",
            "XLS",
            "XLSM",
            "ODS",
            "CSV",
            "PPTX",
            "PPT",
            "PPTM",
            "RTF",
            "TXT",
            "XML",
            "SQL",
            "ZIP",
            "BACPAC",
            "TIF",
            "TIFF"

                    Dim bUseCloudStorage As Boolean = GarlaZo.NetworkSecurity.UseAzureBlobStorage

                    If MyHTML5Supported Then
                        If nPreviewTrackReference <> 0 Then


                            Dim oURI As Uri = Nothing
                            Try
                                ' A URI from FileAzureMirror is shown in the browser below.
                                ' Without one, the last-write time decides what happens: a time
                                ' later than Date.MinValue starts a background fetch, otherwise
                                ' the not-found panel is shown.
                                oURI = GarlaZo.NetworkSecurity.FileAzureMirror(nPreviewTrackReference)
                                If oURI Is Nothing Then
                                    If GarlaZo.NetworkSecurity.FileGetLastWriteTime(nPreviewTrackReference, 0, String.Empty).ToLocalTime > Date.MinValue Then
                                        ' Active workers are removed first. The new worker is then
                                        ' registered together with a copy of the request, and the
                                        ' method returns, leaving the fetch and its completion
                                        ' handler to carry on.
                                        Dim oThreadWorker As New System.ComponentModel.BackgroundWorker
                                        PreviewWorkerHelper.RemoveActiveWorkers()
                                        Dim infoPass As New PreviewWorkerInfo
                                        infoPass.sPreviewIMDocID = sPreviewIMDocID
                                        infoPass.sPreviewDoc = sPreviewDoc
                                        infoPass.sPreviewDocType = sPreviewDocType
                                        infoPass.sPreviewDocName = sPreviewDocName
                                        infoPass.nPreviewTrackReference = nPreviewTrackReference
                                        PreviewWorkerHelper.Workers.Add(oThreadWorker, infoPass)
                                        AddHandler oThreadWorker.DoWork, AddressOf FetchAzureMirror
                                        AddHandler oThreadWorker.RunWorkerCompleted, AddressOf AzureMirrorFetched
                                        oThreadWorker.RunWorkerAsync()
                                        Exit Sub
                                    Else
                                        ' Without a readable last-write time, the not-found panel
                                        ' shows the file name, or "Unknown" if the path cannot be
                                        ' parsed.
                                        Try
                                            Me.rDocName.Text = System.IO.Path.GetFileName(sPreviewDoc)
                                        Catch ex As Exception
                                            Me.rDocName.Text = "Unknown"
                                        End Try
                                        Me.gNotFound.Visibility = Windows.Visibility.Visible
                                        Exit Sub

                                    End If
                                End If

                            Catch ex As Exception

                            End Try
                            ' Reached when the mirror lookup threw. The request is stored in
                            ' moThreadPreview and GetPreview runs on a new thread with the
                            ' window's dispatcher. A control not hosted in a window makes
                            ' GetWindow return Nothing, the exception is swallowed and no thread
                            ' starts.
                            If oURI Is Nothing Then
                                Try
                                    moThreadPreview = New PreviewValues
                                    moThreadPreview.mnTrackReference = nPreviewTrackReference
                                    moThreadPreview.msPreviewDocName = sPreviewDocName
                                    moThreadPreview.msPreviewDoc = sPreviewDoc
                                    moThreadPreview.msPreviewIMDocID = sPreviewIMDocID
                                    moThreadPreview.msType = sPreviewDocType

                                    Dim oUISyncContext As Dispatcher = Window.GetWindow(Me).Dispatcher

                                    Dim oNewThread As New Thread(Sub() GetPreview(nPreviewTrackReference, oUISyncContext))
                                    ' Apartment state must be set before Start; it cannot be
                                    ' changed once the thread runs.
                                    oNewThread.SetApartmentState(System.Threading.ApartmentState.STA)
                                    oNewThread.Start()

                                Catch

                                End Try

                            End If
                            Dim sURI As String = msPreviewDoc
                            Try
                                ' The mirror URI is used only when the clock is synchronised and
                                ' the XPS viewer is not forced. Otherwise about:blank sends the
                                ' document to the copy-thread path as well, even after a
                                ' GetPreview thread was started above.
                                If oURI IsNot Nothing And IsClockSynchronized And Not mbMustUseXPSViewer Then
                                    sURI = oURI.AbsoluteUri()
                                Else
                                    sURI = "about:blank"
                                End If
                            Catch
                                sURI = "about:blank"
                            End Try

                            If sURI = "about:blank" Then
                                Exit Select
                            End If

                            msPreviewDoc = sURI


                            oParams.msPreviewDoc = msPreviewDoc

                            Dim oBrowser As WPFBrowser = Nothing
                            Try
                                oBrowser = Me.NewBrowser()
                            Catch

                            End Try
                            If oBrowser IsNot Nothing Then
                                oBrowser.NavigateToPDF(msPreviewDoc, Not bUseCloudStorage)
                                oBrowser.Margin = New Thickness(1)
                                gPreview.Children.Add(oBrowser)

                                Return
                            End If
                        End If
                    End If


            End Select

            ' Fallback for every case not handled above: the multimedia grid is hidden and a new
            ' five-second timer is started.
            Me.gMultiMedia.Visibility = Visibility.Collapsed


            mtEnoughAlready = New Windows.Forms.Timer
            mtEnoughAlready.Interval = 5000
            mtEnoughAlready.Start()

            ' Any earlier preview-thread timer is stopped and disposed so only one such timer is
            ' alive at a time.
            If mdtPreviewThreadTimer IsNot Nothing Then
                Try
                    mdtPreviewThreadTimer.Stop()
                Catch

                End Try
                Try
                    mdtPreviewThreadTimer.Dispose()
                Catch

                End Try
                mdtPreviewThreadTimer = Nothing
            End If


            ' The copy thread is created but not started here. It and its parameters are stored in
            ' the Tag of a 300 ms timer, which is the only reference this method keeps to them.
            Dim oNewPreviewThread As New PreviewThread
            oNewPreviewThread.oThread = New Thread(AddressOf CopyDocToTemp)
            oNewPreviewThread.oThreadData = oParams

            mdtPreviewThreadTimer = New Windows.Forms.Timer()
            mdtPreviewThreadTimer.Tag = oNewPreviewThread
            mdtPreviewThreadTimer.Interval = 300
            mdtPreviewThreadTimer.Start()
        End If

    End Sub

#End Region


End Class
