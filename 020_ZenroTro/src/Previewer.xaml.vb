' Runs a single preview request for PreviewControl: it works out which document to show, stages a
' local copy of it in msTempFolder, then hands it to one of several viewers. The source path comes
' from msPreviewDoc, msPreviewIMDocID, or both. When an ID is set, the GetIManageDocument event is
' raised and the value passed to it is read back as the path. A copy is staged by an HttpClient
' download for http/https sources and by NetworkSecurity.FileCopy otherwise, after a
' FastChecks.FastFileExists probe. The URL scheme and the upper-cased extension then pick one of
' these: a browser from NewBrowser, oEvlavelViewer, a viewer from CreateDevExpressViewer,
' FindInDocViewer for XPS, PreviewFile, or an HTML notice written beside the temp copy. Nearly
' every failure is swallowed, and the result is a blank tbDocumentName or a visible gNotFound or
' gTimedOut panel.
Imports System.IO
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.ComponentModel.Design
Imports GarlaZo
Imports KHWPFPDFViewer
Imports Vlc.DotNet.Wpf
Imports System.Windows.Forms.Integration
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports TiffReaderKH
Imports System.Windows.Media

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable
    ''' <summary>
    ''' The timer is taken down before any work starts, so this body runs once per arm of the timer
    ''' even though the staging and downloads below block until they finish.
    ''' </summary>
    Private Sub mdtPreviewTimer_Tick(sender As Object, e As EventArgs) Handles mdtPreviewTimer.Tick
        'check to see if the file resides locally, if not: copy it to the temp folder from client NAS location
        Dim preview_doc_exists As Boolean
        ' Holds the browser created for this preview, if any. At the end its presence decides
        ' between focusing the browser and adding the DevExpress viewer to gPreview.
        Dim oBrowser As WPFBrowser = Nothing
        ' Typed as Object, so DocumentSource and Margin are bound late, at run time, against
        ' whatever CreateDevExpressViewer returns.
        Dim oDevExpressViewer As Object = Nothing
        ' Records that the staging section already ran the existence probe, so the later
        ' second-chance copy reuses preview_doc_exists instead of probing the source again.
        Dim preview_file_downloaded As Boolean = False
        ' Each teardown step has its own Try, so a throw from Stop does not skip the others.
        ' Assigning Nothing to the field that carries the Handles clause also unhooks this handler
        ' from that timer instance.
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

        ' Everything below writes into msTempFolder: downloaded copies, file copies and the HTML
        ' notices. So the folder must exist before staging begins.
        If Not Directory.Exists(msTempFolder) Then
            Directory.CreateDirectory(msTempFolder)
        End If

        ' Runs before any early exit, so even an empty request leaves the control in whatever
        ' state Clear sets.
        Clear()

        ' lsMyPreviewDoc is only the bare file name used inside msTempFolder. msPreviewDoc keeps
        ' the full source path or URL, and the viewers below use both.
        Dim lsMyPreviewDoc As String = ""
        ' Three cases follow. With neither path nor ID, the control is blanked and the method
        ' exits. With only an ID, the path is resolved through the event. With a path, an ID can
        ' still replace it.
        If msPreviewDoc = "" Then
            ' Nothing identifies a document, so the name is blanked and nothing is staged or
            ' shown.
            If msPreviewIMDocID = "" Then
                tbDocumentName.Text = ""
                Exit Sub
            Else
                'some reason Preview doc isn't set, only the ID:
                Try
                    'Convert the iManage ID to a file name:
                    RaiseEvent GetIManageDocument(msPreviewIMDocID, msTempFolder, msPreviewDoc)
                Catch ex As Exception
                    ' A handler that throws ends the preview with a blank name and no viewer.
                    tbDocumentName.Text = ""
                    Exit Sub
                End Try
                ' The handler left no path, so there is nothing to stage or preview.
                If msPreviewDoc = "" Then
                    tbDocumentName.Text = ""
                    Exit Sub
                End If
                ' In this branch the name is taken straight from the resolved path. It does not
                ' pass through MakeFilePathEvenSafer, and no staging copy is made here; only the
                ' second-chance check after the extension is found may copy it.
                lsMyPreviewDoc = msPreviewDoc
                Try
                    If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        'this is a full path to a remote HTTP location
                        lsMyPreviewDoc = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)
                    ElseIf msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        'this is a full path to a remote HTTP location
                        lsMyPreviewDoc = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)
                    Else
                        ' Non-URL sources are split on the backslash only. A forward-slash local
                        ' path therefore keeps its full text as the name.
                        lsMyPreviewDoc = msPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
                    End If
                Catch ex As Exception

                End Try
            End If
        Else
            ' When both a path and an ID are set, a non-empty result from the event wins and
            ' overwrites msPreviewDoc. An empty result or a throwing handler falls back to the
            ' given path.
            If msPreviewIMDocID <> "" Then
                lsMyPreviewDoc = ""
                Try
                    'Convert the iManage ID to a file name:
                    RaiseEvent GetIManageDocument(msPreviewIMDocID, msTempFolder, lsMyPreviewDoc)
                Catch ex As Exception
                    ' A failed lookup counts as no result, so the original msPreviewDoc is used.
                    lsMyPreviewDoc = ""
                End Try
                ' After this If, lsMyPreviewDoc equals msPreviewDoc on every path through this
                ' branch.
                If lsMyPreviewDoc = "" Then
                    lsMyPreviewDoc = msPreviewDoc
                Else
                    'Looks like we got the file returned from the folder property:
                    msPreviewDoc = lsMyPreviewDoc
                End If
            Else
                lsMyPreviewDoc = msPreviewDoc
            End If
            ' Because lsMyPreviewDoc still equals msPreviewDoc here, the separator index taken
            ' from msPreviewDoc points into the same text, and the name comes out as in the
            ' ID-only case.
            Try
                If lsMyPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    'this is a full path to a remote HTTP location
                    lsMyPreviewDoc = lsMyPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)
                ElseIf lsMyPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    'this is a full path to a remote HTTP location
                    lsMyPreviewDoc = lsMyPreviewDoc.Substring(msPreviewDoc.LastIndexOf("/") + 1)
                Else
                    lsMyPreviewDoc = lsMyPreviewDoc.Substring(msPreviewDoc.LastIndexOf("\") + 1)
                End If
            Catch ex As Exception

            End Try

            ' The extracted name is passed through MakeFilePathEvenSafer before it is joined to
            ' msTempFolder for the delete, copy and notice paths below.
            lsMyPreviewDoc = MakeFilePathEvenSafer(lsMyPreviewDoc)
            Try
                ' A source that already lies under msTempFolder is not copied, because its leading
                ' msTempFolder.Length characters match. With a temp folder of "C:\T", the source
                ' "C:\T\x.pdf" matches. A source shorter than the folder path cannot match, so it
                ' goes to the Else and is staged the same way.
                If msPreviewDoc.Length >= msTempFolder.Length Then
                    If msPreviewDoc.Substring(0, msTempFolder.Length) = msTempFolder Then
                        'preview file is in evlavel temp folder:
                    Else
                        'Delete the file if it exists
                        If NetworkSecurity.FileExists(msTempFolder & "\" & lsMyPreviewDoc) Then
                            ' Attributes are reset to Normal before the delete, so a read-only
                            ' leftover from an earlier preview of the same name can be removed.
                            ' Both steps swallow errors, and a copy that cannot be removed is left
                            ' for the copy below to meet.
                            Try
                                NetworkSecurity.FileSetAttributes(msTempFolder & "\" & lsMyPreviewDoc, IO.FileAttributes.Normal)
                            Catch

                            End Try
                            Try
                                DeleteFileHard(msTempFolder & "\" & lsMyPreviewDoc)
                            Catch

                            End Try
                        End If
                        BusyOrNot.SetBusy()
                        ' FastChecks.Timeout is set to 1000 before every FastFileExists probe in
                        ' this method, and the result gates the whole copy.
                        FastChecks.Timeout = 1000
                        preview_doc_exists = FastChecks.FastFileExists(msPreviewDoc)
                        ' Set even when the probe reports the source missing, because it records
                        ' that the probe ran, not that a copy now exists.
                        preview_file_downloaded = True
                        If preview_doc_exists Then
                            ' Both objects are created per call and released in the Finally. A
                            ' failed download surfaces from Wait and is swallowed by the empty
                            ' Catch, which leaves no temp copy for the existence checks further
                            ' down.
                            Dim client As System.Net.Http.HttpClient = Nothing
                            Dim Task As System.Threading.Tasks.Task(Of Byte()) = Nothing

                            Try
                                client = New System.Net.Http.HttpClient

                                If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    Task = client.GetByteArrayAsync(msPreviewDoc)
                                    Task.Wait()
                                    System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                                ElseIf msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    Task = client.GetByteArrayAsync(msPreviewDoc)
                                    Task.Wait()
                                    System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                                Else
                                    ' For non-URL sources the staged file has the same path shape
                                    ' as the download target: msTempFolder, a backslash, then the
                                    ' safe name.
                                    NetworkSecurity.FileCopy(msPreviewDoc, msTempFolder & "\" & lsMyPreviewDoc, False, False)
                                End If
                            Catch

                            Finally
                                ' The Finally runs whether the write succeeded or threw, and every
                                ' dispose is guarded so cleanup cannot raise.
                                If Task IsNot Nothing Then
                                    Try
                                        Task.Dispose()
                                    Catch ex As Exception

                                    End Try
                                    Task = Nothing
                                End If
                                If client IsNot Nothing Then
                                    Try
                                        client.Dispose()
                                    Catch

                                    End Try
                                    client = Nothing
                                End If
                            End Try
                        End If
                    End If
                Else
                    'Delete the file if it exists
                    If NetworkSecurity.FileExists(msTempFolder & "\" & lsMyPreviewDoc) Then
                        ' Same remove-then-stage sequence as above, for sources whose path is
                        ' shorter than msTempFolder and so cannot be inside it.
                        Try
                            NetworkSecurity.FileSetAttributes(msTempFolder & "\" & lsMyPreviewDoc, IO.FileAttributes.Normal)
                        Catch

                        End Try
                        Try
                            DeleteFileHard(msTempFolder & "\" & lsMyPreviewDoc)
                        Catch

                        End Try
                    End If
                    BusyOrNot.SetBusy()
                    FastChecks.Timeout = 1000
                    ' The probe result stays in preview_doc_exists, and the local-file branch
                    ' later reads it to decide whether to check the source itself.
                    preview_doc_exists = FastChecks.FastFileExists(msPreviewDoc)
                    preview_file_downloaded = True
                    If preview_doc_exists Then
                        Dim client As System.Net.Http.HttpClient = Nothing
                        Dim Task As System.Threading.Tasks.Task(Of Byte()) = Nothing

                        ' The download or copy here matches the one in the previous branch. A
                        ' failure leaves no temp copy, and the error is not reported.
                        Try
                            client = New System.Net.Http.HttpClient

                            If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                Task = client.GetByteArrayAsync(msPreviewDoc)
                                Task.Wait()
                                System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                            ElseIf msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                Task = client.GetByteArrayAsync(msPreviewDoc)
                                Task.Wait()
                                System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                            Else
                                NetworkSecurity.FileCopy(msPreviewDoc, msTempFolder & "\" & lsMyPreviewDoc, False, False)
                            End If
                        Catch

                        Finally
                            If Task IsNot Nothing Then
                                Try
                                    Task.Dispose()
                                Catch ex As Exception

                                End Try
                                Task = Nothing
                            End If
                            If client IsNot Nothing Then
                                Try
                                    client.Dispose()
                                Catch

                                End Try
                                client = Nothing
                            End If
                        End Try
                    End If
                End If

            Catch ex As Exception

            End Try
        End If
        If lsMyPreviewDoc = "" Then
            tbDocumentName.Text = ""
            Exit Sub
        End If

        Dim lsPreviewDocExt As String = ""

        'Now the preview file is in our temp folder: Time to Preview
        'Try to determine extension for preview type:
        Try
            ' The extension is the text after the last dot, upper-cased. For example,
            ' "report.v2.pdf" gives "PDF". A name with no dot leaves the extension empty, which
            ' later falls to the general branches.
            If lsMyPreviewDoc.IndexOf(".") > -1 Then
                lsPreviewDocExt = lsMyPreviewDoc.Substring(lsMyPreviewDoc.LastIndexOf(".") + 1).ToUpper()
            End If
        Catch

        End Try
        Try
            ' Drops a query string carried over from a URL name. For example, "view.aspx?id=3"
            ' gives "ASPX?ID=3" after ToUpper, and cutting at "?" leaves "ASPX".
            If lsPreviewDocExt.IndexOf("?") > -1 Then
                lsPreviewDocExt = lsPreviewDocExt.Substring(0, lsPreviewDocExt.IndexOf("?"))
            End If
        Catch

        End Try

        'Not complete yet: Did we determine that the preview file is in place:
        Try
            ' A second chance to stage the file when the temp copy is still missing, for example
            ' after the ID-only branch, which never copied. If the probe already ran, its result
            ' is reused instead of probing again.
            If msPreviewDoc <> "about:blank" Then
                If Not NetworkSecurity.FileExists(msTempFolder & "\" & lsMyPreviewDoc) Then
                    'Don't have the file yet:
                    If Not preview_file_downloaded Then
                        FastChecks.Timeout = 1000
                        preview_doc_exists = FastChecks.FastFileExists(msPreviewDoc)
                    End If
                    ' Same download-or-copy step as in staging, aimed at the same temp path.
                    If preview_doc_exists Then
                        Dim client As System.Net.Http.HttpClient = Nothing
                        Dim Task As System.Threading.Tasks.Task(Of Byte()) = Nothing

                        Try
                            client = New System.Net.Http.HttpClient

                            If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                Task = client.GetByteArrayAsync(msPreviewDoc)
                                Task.Wait()
                                System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                            ElseIf msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                Task = client.GetByteArrayAsync(msPreviewDoc)
                                Task.Wait()
                                System.IO.File.WriteAllBytes(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc), Task.Result)
                            Else
                                NetworkSecurity.FileCopy(msPreviewDoc, msTempFolder & "\" & lsMyPreviewDoc, False, False)
                            End If
                        Catch

                        Finally
                            If Task IsNot Nothing Then
                                Try
                                    Task.Dispose()
                                Catch ex As Exception

                                End Try
                                Task = Nothing
                            End If
                            If client IsNot Nothing Then
                                Try
                                    client.Dispose()
                                Catch

                                End Try
                                client = Nothing
                            End If
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure in the second-chance staging abandons the preview with a blank name.
            Try
                tbDocumentName.Text = ""
                Exit Sub
            Catch

            End Try
        End Try

        ' A path cleared along the way (for example by an event handler) cannot be shown, so the
        ' method stops here.
        If String.IsNullOrEmpty(msPreviewDoc) Then
            tbDocumentName.Text = ""
            Exit Sub
        End If
        Try
            Dim sUri As Uri = Nothing
            ' The scheme picks one of three branches: http, https, or anything else, which is
            ' treated as a local or network file path. The http and https branches run the same
            ' steps.
            If msPreviewDoc.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                'this is a full path to a remote HTTP location
                Select Case lsPreviewDocExt
                    ' Markup and server-page extensions are opened straight from the remote URL in
                    ' a new browser. Any temp copy is ignored.
                    Case "PDF5", "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                        'Just try to preview the remote document in the browser or XPS window
                        sUri = New Uri(msPreviewDoc)
                        oBrowser = NewBrowser()
                        oBrowser.Navigate(sUri)

                    Case Else
                        ' blPreviewed becomes True only when a dedicated PDF viewer accepted the
                        ' document. Otherwise the fallback at the end of this Case shows the temp
                        ' copy, or the remote URL, in a browser.
                        Dim blPreviewed As Boolean = False
                        ' An invalid PDF gets a static HTML notice instead of a viewer. This path
                        ' ends with Exit Sub, which skips the focus step and leaves tbDocumentName
                        ' unset.
                        If lsPreviewDocExt = "PDF" And Not LanneVan.Pose.IsValidPDF(msPreviewDoc, String.Empty) Then
                            'can't preview this PDF in the browser or XPS viewer
                            Dim lsEncodedDocName As String = ""
                            Try
                                ' The display name is HTML-encoded before it goes into the notice
                                ' markup. If encoding fails, the notice shows an empty name.
                                lsEncodedDocName = HTMLEncode(msPreviewDocName)
                            Catch

                            End Try
                            Dim lsHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf & _
                            "<html>" & vbCrLf & _
                            "  <head>" & vbCrLf & _
                            "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf & _
                            "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf & _
                            "  </head>" & vbCrLf & vbCrLf & _
                            "  <body>" & vbCrLf & _
                            "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf & _
                            "    <table width:100%;table-layout:fixed;>" & vbCrLf & _
                            "      <tr>" & vbCrLf & _
                            "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf & _
                            "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>" & _
                                               "File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & lsEncodedDocName & _
                               "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf & _
                            "        </td>" & vbCrLf & _
                            "      </tr>" & vbCrLf & _
                            "    </table>" & vbCrLf & _
                            "    </div>" & vbCrLf & _
                            "  </body>" & vbCrLf & _
                            "</html>"
                            ' The notice is written beside the temp copy with ".html" appended.
                            ' For example, "C:\T\a.pdf" gives "C:\T\a.pdf.html".
                            NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html", lsHTML, System.Text.Encoding.UTF8)
                            oBrowser = NewBrowser() 'oWebBrowser
                            sUri = New Uri(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html")
                            ' If writing the notice failed, a blank page is shown instead of a
                            ' missing file.
                            If Not URIFileExists(sUri) Then
                                oBrowser.Navigate("about:blank")
                            Else
                                oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                            End If
                            Exit Sub
                        ElseIf lsPreviewDocExt = "PDF" And AdobePreviewer = "Evlavel" Then
                            'previews files in the Evlavel Viewer (If it's on the newtwork)
                            Try
                                ' oEvlavelViewer is given msPreviewDoc itself, not the temp copy.
                                ' When the existence check fails, the miss is logged and
                                ' blPreviewed stays False, so the browser fallback below still
                                ' runs.
                                If NetworkSecurity.FileExists(msPreviewDoc) Then
                                    oEvlavelViewer.Visibility = Windows.Visibility.Visible
                                    oEvlavelViewer.SetDocument(msPreviewDoc)
                                    blPreviewed = True
                                Else
                                    Dim lsEMsg As String = "File does not exist"
                                    If Not String.IsNullOrEmpty(msPreviewDoc) Then
                                        lsEMsg = lsEMsg & ": " & msPreviewDoc
                                    Else
                                        lsEMsg = lsEMsg & ": (file name is blank)"
                                    End If
                                    ' Missing files are only logged. A Nothing exception tells the
                                    ' logger there is no exception to record.
                                    KHPDFViewer.LogPreviewError(lsEMsg, Nothing)
                                End If
                            Catch ex As Exception
                                Dim lsEMsg As String = "Error Previewing File"
                                If Not String.IsNullOrEmpty(msPreviewDoc) Then
                                    lsEMsg = lsEMsg & ": " & msPreviewDoc
                                Else
                                    lsEMsg = lsEMsg & ": (file name is blank)"
                                End If
                                KHPDFViewer.LogPreviewError(lsEMsg, ex)
                            End Try
                            ' Marks that no browser address applies for this viewer and releases
                            ' any browser already created.
                            sUri = New Uri("about:blank")
                            If oBrowser IsNot Nothing Then
                                Try
                                    oBrowser.Dispose()
                                Catch

                                End Try
                                oBrowser = Nothing
                            End If
                        End If
                        ' This is a separate If, not an ElseIf, so it is tested even after the
                        ' block above. Because both test the same AdobePreviewer value against
                        ' different strings, at most one of the two viewer blocks can run.
                        If lsPreviewDocExt = "PDF" And AdobePreviewer = "DevExpress" And HasDevExpressViewer Then
                            'Previews files in the iManage IPE Previewer (If the file can be accessed)
                            Try
                                'Try to preview the file in the iManage IPE
                                oDevExpressViewer = CreateDevExpressViewer()
                                ' Any throw from creating the viewer or setting DocumentSource
                                ' leaves blPreviewed False, and control goes on to the fallback.
                                oDevExpressViewer.DocumentSource = msPreviewDoc
                                blPreviewed = True
                            Catch
                            End Try
                            sUri = New Uri("about:blank")
                            If oBrowser IsNot Nothing Then
                                Try
                                    oBrowser.Dispose()
                                Catch

                                End Try
                                oBrowser = Nothing
                            End If
                        End If
                        ' Fallback when no PDF viewer took the document: show the staged copy
                        ' through GetPreviewDoc if it exists, otherwise open the remote URL
                        ' directly.
                        If Not blPreviewed Then
                            'preview this outside the iManage IPE
                            If NetworkSecurity.FileExists(msTempFolder & "\" & lsMyPreviewDoc) Then
                                'preview file does exist ! 
                                sUri = GetPreviewDoc(msTempFolder & "\" & lsMyPreviewDoc, msPreviewDoc, New Uri("about:blank"))
                                ' The extension test is case-sensitive, so only ".xps" in lower
                                ' case goes to FindInDocViewer. Every other result opens in a
                                ' browser through the share-style rewrite.
                                If Path.GetExtension(sUri.LocalPath) = ".xps" Then
                                    FindInDocViewer(sUri.LocalPath)
                                Else
                                    oBrowser = NewBrowser()
                                    oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                                End If
                            Else
                                ' With no temp copy, the browser loads the remote URL as given.
                                oBrowser = NewBrowser() 'oWebBrowser
                                sUri = New Uri(msPreviewDoc)
                                oBrowser.Navigate(sUri)
                            End If
                        End If
                End Select
            ElseIf msPreviewDoc.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                'this is a full path to a remote HTTP location
                'preview doc at local path if it exists, otherwise preview document at remote path:
                Select Case lsPreviewDocExt
                    ' Same direct-navigation list as the http branch, applied to https URLs.
                    Case "PDF5", "HTM", "HTML", "XHTML", "JHTML", "ASP", "ASPX", "AXD", "ASX", "ASMX", "ASHX", "JSP", "JSPX", "PL", "PHP", "PHP4", "PHP3", "PHTML", "PY", "RB", "RHTML"
                        'Just try to preview the remote document in the browser or XPS window
                        sUri = New Uri(msPreviewDoc)
                        oBrowser = NewBrowser() 'oWebBrowser
                        oBrowser.Navigate(sUri)
                    Case Else
                        Dim blPreviewed As Boolean = False
                        ' Same corrupted-PDF notice as the http branch. This path also ends the
                        ' method early without setting tbDocumentName.
                        If lsPreviewDocExt = "PDF" And Not LanneVan.Pose.IsValidPDF(msPreviewDoc, String.Empty) Then
                            'can't preview this PDF in the browser or XPS viewer
                            Dim lsEncodedDocName As String = ""
                            Try
                                lsEncodedDocName = HTMLEncode(msPreviewDocName)
                            Catch

                            End Try
                            Dim lsHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf & _
                            "<html>" & vbCrLf & _
                            "  <head>" & vbCrLf & _
                            "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf & _
                            "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf & _
                            "  </head>" & vbCrLf & vbCrLf & _
                            "  <body>" & vbCrLf & _
                            "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf & _
                            "    <table width:100%;table-layout:fixed;>" & vbCrLf & _
                            "      <tr>" & vbCrLf & _
                            "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf & _
                            "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>" & _
                                               "File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & lsEncodedDocName & _
                               "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf & _
                            "        </td>" & vbCrLf & _
                            "      </tr>" & vbCrLf & _
                            "    </table>" & vbCrLf & _
                            "    </div>" & vbCrLf & _
                            "  </body>" & vbCrLf & _
                            "</html>"
                            NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html", lsHTML, System.Text.Encoding.UTF8)
                            oBrowser = NewBrowser() 'oWebBrowser
                            sUri = New Uri(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html")
                            If Not URIFileExists(sUri) Then
                                oBrowser.Navigate("about:blank")
                            Else
                                oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                            End If
                            Exit Sub
                        ElseIf lsPreviewDocExt = "PDF" And AdobePreviewer = "Evlavel" Then
                            'previews files in the Evlavel Viewer (If it's on the newtwork)
                            Try
                                ' As in the http branch, the viewer is given the https source
                                ' itself, and a failed existence check is only logged.
                                If NetworkSecurity.FileExists(msPreviewDoc) Then
                                    oEvlavelViewer.Visibility = Windows.Visibility.Visible
                                    oEvlavelViewer.SetDocument(msPreviewDoc)
                                    blPreviewed = True
                                Else
                                    Dim lsEMsg As String = "File does not exist"
                                    If Not String.IsNullOrEmpty(msPreviewDoc) Then
                                        lsEMsg = lsEMsg & ": " & msPreviewDoc
                                    Else
                                        lsEMsg = lsEMsg & ": (file name is blank)"
                                    End If
                                    KHPDFViewer.LogPreviewError(lsEMsg, Nothing)
                                End If
                            Catch ex As Exception
                                Dim lsEMsg As String = "Error Previewing File"
                                If Not String.IsNullOrEmpty(msPreviewDoc) Then
                                    lsEMsg = lsEMsg & ": " & msPreviewDoc
                                Else
                                    lsEMsg = lsEMsg & ": (file name is blank)"
                                End If
                                KHPDFViewer.LogPreviewError(lsEMsg, ex)
                            End Try
                            sUri = New Uri("about:blank")
                            If oBrowser IsNot Nothing Then
                                Try
                                    oBrowser.Dispose()
                                Catch

                                End Try
                                oBrowser = Nothing
                            End If
                        End If
                        ' Same separate If as in the http branch: only the value of AdobePreviewer
                        ' decides which viewer block runs.
                        If lsPreviewDocExt = "PDF" And AdobePreviewer = "DevExpress" And HasDevExpressViewer Then
                            'Previews files in the iManage IPE Previewer (If the file can be accessed)
                            Try
                                'Try to preview the file in the iManage IPE
                                oDevExpressViewer = CreateDevExpressViewer()
                                oDevExpressViewer.DocumentSource = msPreviewDoc
                                blPreviewed = True
                            Catch
                            End Try
                            sUri = New Uri("about:blank")
                            If oBrowser IsNot Nothing Then
                                Try
                                    oBrowser.Dispose()
                                Catch

                                End Try
                                oBrowser = Nothing
                            End If
                        End If
                        ' Same fallback as the http branch: the staged copy if present, otherwise
                        ' the remote https URL.
                        If Not blPreviewed Then
                            If NetworkSecurity.FileExists(msTempFolder & "\" & lsMyPreviewDoc) Then
                                sUri = GetPreviewDoc(msTempFolder & "\" & lsMyPreviewDoc, msPreviewDoc, New Uri("about:blank"))
                                If Path.GetExtension(sUri.LocalPath) = ".xps" Then
                                    FindInDocViewer(sUri.LocalPath)
                                Else
                                    ' The same browser creation as elsewhere; the call is written
                                    ' without parentheses.
                                    oBrowser = NewBrowser
                                    oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                                End If
                            Else
                                oBrowser = NewBrowser() 'oWebBrowser
                                sUri = New Uri(msPreviewDoc)
                                oBrowser.Navigate(sUri)
                            End If
                        End If
                End Select
            Else
                'Not sure if this exists locally, on the LAN or on the Internet
                gNotFound.Visibility = Visibility.Collapsed
                ' Both status panels are hidden first, so at most one of them is shown by the
                ' checks below.
                gTimedOut.Visibility = Visibility.Collapsed

                ' When the probe never ran or reported the source missing, the source is checked
                ' directly. This includes sources already inside msTempFolder, which skipped
                ' staging. An empty path shows gTimedOut, a folder shows only its name, and a
                ' missing file shows gNotFound.
                If Not preview_doc_exists Then
                    'This is frequently empty for preview controls not being previewed (ie: logged off)
                    If String.IsNullOrEmpty(msPreviewDoc) Then
                        gTimedOut.Visibility = Visibility.Visible
                        Exit Sub
                    End If
                    ' A folder is not an error: its name is shown and no viewer is opened.
                    If Directory.Exists(msPreviewDoc) Then
                        tbDocumentName.Text = msPreviewDocName
                        'folder does exist:
                        'Don't say file not found if it's a folder instead of a file:
                        Exit Sub
                    End If
                    If Not File.Exists(msPreviewDoc) Then
                        'preview file does not exist: Report Error
                        gNotFound.Visibility = Visibility.Visible
                        Exit Sub
                    End If
                End If
                If msPreviewDoc.IndexOf("file://", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                    'convert any file:// paths to normal file paths
                    msPreviewDoc = New Uri(msPreviewDoc).LocalPath
                End If
                ' Same corrupted-PDF notice, but this branch has no Exit Sub. It falls through to
                ' the shared ending, which focuses the browser and shows the name.
                If lsPreviewDocExt = "PDF" And Not LanneVan.Pose.IsValidPDF(msPreviewDoc, String.Empty) Then
                    'can't preview this PDF in the browser or XPS viewer
                    Dim lsEncodedDocName As String = ""
                    Try
                        lsEncodedDocName = HTMLEncode(msPreviewDocName)
                    Catch

                    End Try
                    Dim lsHTML As String = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf & _
                                    "<html>" & vbCrLf & _
                                    "  <head>" & vbCrLf & _
                                    "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" & vbCrLf & _
                                    "    <title>Evlavel Software &amp; Services for your Firm</title>" & vbCrLf & _
                                    "  </head>" & vbCrLf & vbCrLf & _
                                    "  <body>" & vbCrLf & _
                                    "    <div style=""position absolute; width: 300px; border: solid; border-color: #404080; padding: 10px;"">" & vbCrLf & _
                                    "    <table width:100%;table-layout:fixed;>" & vbCrLf & _
                                    "      <tr>" & vbCrLf & _
                                    "        <td style=""word-wrap break-word; word-break: break-all;"">" & vbCrLf & _
                                    "          <span style=""font-weight: strong; font-size: 2em;"">Please Note:</span><br><br>" & _
                                                       "File <span style=""font-weight: strong; font-size: 1.3em; color: #804040;"">" & lsEncodedDocName & _
                                       "</span> cannot be previewed.<br><br>The file appears to be corrupted." & vbCrLf & _
                                    "        </td>" & vbCrLf & _
                                    "      </tr>" & vbCrLf & _
                                    "    </table>" & vbCrLf & _
                                    "    </div>" & vbCrLf & _
                                    "  </body>" & vbCrLf & _
                                    "</html>"
                    NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html", lsHTML, System.Text.Encoding.UTF8)
                    oBrowser = NewBrowser() 'oWebBrowser
                    sUri = New Uri(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html")
                    If Not URIFileExists(sUri) Then
                        oBrowser.Navigate("about:blank")
                    Else
                        oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                    End If
                ElseIf lsPreviewDocExt = "PDF" And AdobePreviewer = "Evlavel" Then
                    'previews files in the Evlavel Viewer (If it's on the newtwork)
                    Try
                        ' In this local branch, a true HTML5Supported sends PDFs to PreviewFile,
                        ' which is called with "PDF", an empty string and 0. The method then
                        ' returns, before oEvlavelViewer is tried.
                        If HTML5Supported Then
                            PreviewFile(msPreviewDocName, msPreviewDoc, "PDF", String.Empty, 0)
                            Exit Sub
                        End If
                        ' Visibility is the signal read after this Try: the viewer counts as used
                        ' only when it was made Visible here.
                        If NetworkSecurity.FileExists(msPreviewDoc) Then
                            oEvlavelViewer.Visibility = Windows.Visibility.Visible
                            oEvlavelViewer.SetDocument(msPreviewDoc)
                        Else
                            Dim lsEMsg As String = "File does not exist"
                            If Not String.IsNullOrEmpty(msPreviewDoc) Then
                                lsEMsg = lsEMsg & ": " & msPreviewDoc
                            Else
                                lsEMsg = lsEMsg & ": (file name is blank)"
                            End If
                            KHPDFViewer.LogPreviewError(lsEMsg, Nothing)
                        End If
                    Catch ex As Exception
                        Dim lsEMsg As String = "Error Previewing File"
                        If Not String.IsNullOrEmpty(msPreviewDoc) Then
                            lsEMsg = lsEMsg & ": " & msPreviewDoc
                        Else
                            lsEMsg = lsEMsg & ": (file name is blank)"
                        End If
                        KHPDFViewer.LogPreviewError(lsEMsg, ex)
                    End Try
                    ' When oEvlavelViewer is not showing, the staged copy is tried in a browser or
                    ' the XPS viewer instead.
                    If oEvlavelViewer.Visibility = Visibility.Visible Then
                        sUri = New Uri("about:blank")
                        If oBrowser IsNot Nothing Then
                            Try
                                oBrowser.Dispose()
                            Catch

                            End Try
                            oBrowser = Nothing
                        End If
                    Else
                        ' GetPreviewDoc gets the temp copy of the document as its first argument
                        ' here.
                        sUri = GetPreviewDoc(msTempFolder & "\" & lsMyPreviewDoc, msPreviewDoc, New Uri("about:blank"))
                        ' Nothing is shown unless the file GetPreviewDoc pointed to really exists.
                        If URIFileExists(sUri) Then
                            If Path.GetExtension(sUri.LocalPath) = ".xps" Then
                                FindInDocViewer(sUri.LocalPath)
                            Else
                                oBrowser = NewBrowser() 'oWebBrowser
                                oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                            End If
                        End If
                    End If
                ElseIf lsPreviewDocExt = "PDF" And AdobePreviewer = "DevExpress" And HasDevExpressViewer Then
                    'Previews files in the iManage IPE Previewer (If the file can be accessed)
                    Try
                        ' Same HTML5 precedence as the oEvlavelViewer branch: PreviewFile handles
                        ' the PDF and the method returns.
                        If HTML5Supported Then
                            PreviewFile(msPreviewDocName, msPreviewDoc, "PDF", String.Empty, 0)
                            Exit Sub
                        End If
                        'Try to preview the file in the iManage IPE
                        If NetworkSecurity.FileExists(msPreviewDoc) Then
                            ' The viewer is created only when the source exists. Otherwise
                            ' oDevExpressViewer stays Nothing and the Else below runs.
                            oDevExpressViewer = CreateDevExpressViewer()
                            ' The margin set here is replaced with 1 when the viewer is added to
                            ' gPreview at the end.
                            oDevExpressViewer.Margin = New Windows.Thickness(2)
                            Try
                                oDevExpressViewer.DocumentSource = msPreviewDoc
                            Catch ex As Exception
                                ' The exception is matched by its runtime class name through
                                ' TypeName, so no reference to its type is needed. Any exception
                                ' class with that name matches.
                                If TypeName(ex) = "MissingOrInvalidPdfPasswordException" Then
                                    ' A centered notice for encrypted PDFs, built line by line. It
                                    ' is saved under the same "<name>.html" path as the
                                    ' corrupted-file notice.
                                    Dim lsHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    lsHTML &= vbCrLf & "<html>"
                                    lsHTML &= vbCrLf & "  <head>"
                                    lsHTML &= vbCrLf & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    lsHTML &= vbCrLf & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                    lsHTML &= vbCrLf & "  </head>"
                                    lsHTML &= vbCrLf & ""
                                    lsHTML &= vbCrLf & "  <body>"
                                    lsHTML &= vbCrLf & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                    lsHTML &= vbCrLf & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>This file cannot be previewed. It is encrypted."
                                    lsHTML &= vbCrLf & "    </div>"
                                    lsHTML &= vbCrLf & "  </body>"
                                    lsHTML &= vbCrLf & "</html>"
                                    ' This path is what the Else below passes to GetPreviewDoc, so
                                    ' the notice is what appears in the browser.
                                    NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html", lsHTML, System.Text.Encoding.UTF8)
                                    ' Clearing oDevExpressViewer sends control to the Else branch below,
                                    ' which shows the notice instead of adding the viewer.
                                    oDevExpressViewer = Nothing
                                Else
                                    ' Any other load failure also drops the viewer, but writes no
                                    ' notice. The Else then shows something only if the file
                                    ' GetPreviewDoc points to exists.
                                    oDevExpressViewer = Nothing
                                End If
                            End Try
                        End If
                    Catch

                    End Try
                    ' A non-null oDevExpressViewer means DocumentSource was accepted. It is added to
                    ' gPreview at the end, once no browser exists.
                    If oDevExpressViewer IsNot Nothing Then
                        ' The viewer is kept and any browser is released, so the ending block adds
                        ' the viewer to gPreview.
                        sUri = New Uri("about:blank")
                        If oBrowser IsNot Nothing Then
                            Try
                                oBrowser.Dispose()
                            Catch

                            End Try
                            oBrowser = Nothing
                        End If
                    Else
                        ' The ".html" notice path is passed as the local copy, which shows the
                        ' encrypted-file notice when one was written.
                        sUri = GetPreviewDoc(System.IO.Path.Combine(msTempFolder, lsMyPreviewDoc) & ".html", msPreviewDoc, New Uri("about:blank"))
                        If URIFileExists(sUri) Then
                            If Path.GetExtension(sUri.LocalPath) = ".xps" Then
                                FindInDocViewer(sUri.LocalPath)
                            Else
                                oBrowser = NewBrowser() 'oWebBrowser
                                oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                            End If
                        End If
                    End If
                Else
                    ' General case for other extensions, and for PDFs when no viewer setting
                    ' applies. A folder again shows only its name, and any file goes through
                    ' GetPreviewDoc.
                    If Not preview_doc_exists AndAlso Directory.Exists(msPreviewDoc) Then
                        tbDocumentName.Text = msPreviewDocName
                        'folder does exist:
                        'Don't say file not found if it's a folder instead of a file:
                        Exit Sub
                    Else
                        ' The staged copy and the original path both go to GetPreviewDoc, and its
                        ' result decides the viewer by extension.
                        sUri = GetPreviewDoc(msTempFolder & "\" & lsMyPreviewDoc, msPreviewDoc, New Uri("about:blank"))
                        If URIFileExists(sUri) Then
                            'preview file does exist ! 
                            If Path.GetExtension(sUri.LocalPath) = ".xps" Then
                                FindInDocViewer(sUri.LocalPath)
                            ElseIf Path.GetExtension(sUri.LocalPath).ToLower() = ".pdf" Then
                                ' A ".pdf" result, compared case-insensitively, goes to
                                ' NavigateToPDF with the unrewritten AbsoluteUri and False.
                                oBrowser = NewBrowser()
                                oBrowser.NavigateToPDF(sUri.AbsoluteUri, False)
                            Else
                                oBrowser = NewBrowser()
                                Try
                                    ' When GetPreviewDoc returns the fixed
                                    ' "PrepareDocForPreview.png" in the system temp folder,
                                    ' NavigateToImage shows it with True. Any other result uses
                                    ' the share-style rewrite. If either call throws, the Catch
                                    ' tries a plain rewritten navigation once more.
                                    If sUri.LocalPath = IO.Path.Combine(IO.Path.GetTempPath, "PrepareDocForPreview.png") Then
                                        oBrowser.NavigateToImage(sUri.LocalPath, True)
                                    Else
                                        oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                                    End If
                                Catch ex As Exception
                                    'Timing Issue: They Closed Preview Before we got here: Now we can't navigate.
                                    oBrowser.Navigate(sUri.AbsoluteUri.Replace("%23search=", "#search=").Replace(":/", "$/").Replace("file$///", "file://" + LocalHostAlias + "/"))
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
            ' Shared ending. A browser showing a real address gets focus through
            ' moDispatcher.Invoke, which runs the call on that dispatcher's thread and waits for
            ' it. A throw there is ignored.
            If oBrowser IsNot Nothing Then
                If sUri.ToString <> "about:blank" Then
                    Try
                        moDispatcher.Invoke(Sub()
                                                oBrowser.FocusContent()
                                            End Sub)
                    Catch ex As Exception

                    End Try
                End If
            ElseIf oEvlavelViewer.Visibility <> Visibility.Visible Then
                ' The DevExpress viewer is added to gPreview only when no browser was created and
                ' oEvlavelViewer is not visible, so the two viewers never stack.
                If oDevExpressViewer IsNot Nothing Then
                    Try
                        oDevExpressViewer.Margin = New System.Windows.Thickness(1)
                        gPreview.Children.Add(oDevExpressViewer)
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' The document name is shown only when control reaches here. Every earlier Exit Sub,
            ' including the http/https notice paths and the PreviewFile hand-offs, leaves it as
            ' Clear left it.
            tbDocumentName.Text = msPreviewDocName
        Catch ex As Exception
            ' Any unexpected failure while choosing a viewer blanks the name. The inner Try keeps
            ' this handler itself from throwing.
            Try
                tbDocumentName.Text = ""
                Exit Sub
            Catch

            End Try
        End Try
    End Sub
End Class
