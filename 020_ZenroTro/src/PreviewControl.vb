' Shows a document preview in a WPF user control whose header has navigation, dock, pin, open and
' check controls; their handlers raise events for the host to act on. The search box splits its
' text into terms, sets mbReload and calls PreviewFile again on the stored document. GetFileHits
' rewrites the body of an HTML file so that each case-insensitive match becomes a red, bold named
' anchor, with back and forward links that wrap around within each term. oSWs holds one stopwatch
' per thread; entries are started through the dispatcher and read back only on
' PreviewValues.oCurrentThread. Dispose stops and releases the preview timer, then calls Clear.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Interop
Imports System.IO.IsolatedStorage
Imports System.Net.Http
Imports System.Windows.Media
Imports LanneVan
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows
Imports GarlaZo

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    ''' <summary>
    ''' Passed on unchanged to PreviewFile when the search is rerun, and to OpenDocument.
    ''' </summary>
    Private mnPreviewTrackReference As Integer
    ''' <summary>
    ''' Read only when the control loads, to choose between the dock-right and dock-out icons.
    ''' </summary>
    Private mbIsDocked As Boolean

#Region "Events"
    ''' <summary>
    ''' Each of these is raised by a header control's mouse or click handler and carries no data,
    ''' except OpenDocument, which passes the stored preview fields.
    ''' </summary>
    Public Event ShowNextDocument As ShowNextDocumentEventHandler
    Public Event ShowPreviousDocument As ShowPreviousDocumentEventHandler
    Public Event CheckedPreviewDocument As CheckedPreviewDocumentEventHandler
    Public Event UncheckedPreviewDocument As UncheckedPreviewDocumentEventHandler
    Public Event DockToggle As DockToggleEventHandler
    Public Event PinThis As PinThisEventHandler
    Public Event UnpinThis As UnpinThisEventHandler
    Public Event OpenDocument As OpenDocumentEventHandler
#End Region

    ''' <summary>
    ''' Windows Forms timer; Dispose stops it, disables it and drops the reference.
    ''' </summary>
    Private WithEvents mdtPreviewTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Set by both search paths just before PreviewFile is called again.
    ''' </summary>
    Private mbReload As Boolean

    Private disposedValue As Boolean


    ''' <summary>
    ''' Each timer step has its own empty Try, so a failure in one does not skip the rest or Clear.
    ''' The disposedValue guard makes a second call do nothing, and the flag is set even when
    ''' disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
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
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Hit numbers start at 1 and are carried ByRef across all search terms, so each term's anchors
    ''' continue the previous term's numbering. Each term re-reads and re-writes the file, so later
    ''' terms see the markup added by earlier ones.
    ''' </summary>
    Private Sub GetFileHits(ByVal sFile As String)
        Dim nCurrentHit As Integer
        Dim sSearchString As String

        nCurrentHit = 1
        If Me.SearchText IsNot Nothing AndAlso Me.SearchText.Count <> 0 Then
            For Each sSearchString In Me.SearchText
                Call GetFileHits(sFile, sSearchString, nCurrentHit)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the file and takes the text between the end of the first "&lt;body" tag and the last
    ''' "&lt;/body". It splits that text into runs of plain text and whole tags, highlights matches
    ''' only in the text runs, then links this term's first and last hits together. Finally it
    ''' writes the file back; if there is no body, the file is left alone.
    ''' </summary>
    Private Sub GetFileHits(ByVal sFile As String, ByVal sSearchString As String, ByRef nCurrentHit As Integer)
        Dim sDoc As String
        Dim sOriginalBody As String
        Dim sReplacementBody As String
        Dim oPosition As Integer
        Dim oEndPosition As Integer
        Dim oBodyEndPosition As Integer
        Dim nLastHit As Integer
        Dim oHitList As List(Of String)
        Dim oTag As String
        Dim oLastTag As Integer
        Dim oSB As StringBuilder
        Dim sText As String

        sDoc = NetworkSecurity.FileReadAllText(sFile, Encoding.UTF8)
        sOriginalBody = ""

        oPosition = -1
        oBodyEndPosition = -1
        oLastTag = -1
        oEndPosition = -1

        ' A trailing wildcard is dropped: "abc*def" searches for "abc", and a term that starts
        ' with "*" is skipped.
        If sSearchString.IndexOf("*") > -1 Then
            sSearchString = sSearchString.Substring(0, sSearchString.IndexOf("*"))
            If sSearchString = "" Then
                GoTo Cancel
            End If
        End If

        Try
            oPosition = sDoc.IndexOf("<body", 0, StringComparison.CurrentCultureIgnoreCase)
        Catch
        End Try
        If oPosition >= 0 Then
            oPosition = sDoc.IndexOf(">", oPosition)
            If oPosition < 0 Then
                GoTo Cancel
            End If

            Try
                oBodyEndPosition = sDoc.IndexOf("</body", 0, StringComparison.CurrentCultureIgnoreCase)
            Catch
            End Try
            ' A closing tag that does not come after the opening tag's ">" also leaves the file
            ' unchanged.
            If Not oBodyEndPosition > oPosition Then
                GoTo Cancel
            End If

' Keeps moving to the next "</body" until none is left, so the last closing tag marks the end of
' the body.
Sec2:
            If sDoc.IndexOf("</body", oBodyEndPosition + 1, StringComparison.CurrentCultureIgnoreCase) > oBodyEndPosition Then
                oBodyEndPosition = sDoc.IndexOf("</body", oBodyEndPosition + 1, StringComparison.CurrentCultureIgnoreCase)
                GoTo Sec2
            End If

            sOriginalBody = sDoc.Substring(oPosition + 1, oBodyEndPosition - oPosition - 1)

            nLastHit = nCurrentHit
            oHitList = New List(Of String)
            oLastTag = -1
            ' oLastTag marks the ">" that ended the previous tag, and oEndPosition marks the next
            ' "<". The text between them is one run, so with a start of -1 the first run begins at
            ' index 0.
            oEndPosition = sOriginalBody.IndexOf("<", oLastTag + 1)
            If oEndPosition = -1 Then
                ' With no tags at all, the whole body is treated as a single text run.
                oEndPosition = sOriginalBody.Length
            End If
            Do While oEndPosition > oLastTag
                sText = sOriginalBody.Substring(oLastTag + 1, oEndPosition - oLastTag - 1)
                If Not String.IsNullOrEmpty(sText) Then
                    sText = SetHit(sText, sSearchString, nCurrentHit)
                    oHitList.Add(sText)
                End If
                ' Searching from oEndPosition finds that same "<" again, so the tag taken next
                ' begins exactly where the text run ended.
                oLastTag = sOriginalBody.IndexOf("<", oEndPosition)
                If oLastTag < 0 Then
                    Exit Do
                End If
                oEndPosition = sOriginalBody.IndexOf(">", oLastTag + 1)
                If oEndPosition < 0 Then
                    Exit Do
                End If
                ' Tags are copied into the output unchanged, so the search never matches inside
                ' markup or attribute values.
                oHitList.Add(sOriginalBody.Substring(oLastTag, oEndPosition - oLastTag + 1))
                oLastTag = oEndPosition ' increment this so we don't get stuck in this loop
                oEndPosition = sOriginalBody.IndexOf("<", oLastTag + 1)
                If oEndPosition = -1 Then
                    oEndPosition = sOriginalBody.Length
                End If
            Loop
            oSB = New StringBuilder()
            For Each oTag In oHitList
                oSB.Append(oTag)
            Next
            sOriginalBody = oSB.ToString()

            If nCurrentHit > nLastHit Then
                ' After SetHit, nCurrentHit is one past this term's last hit. For example, with
                ' nLastHit=1 and three hits, nCurrentHit=4: the first hit's back link "Hit000"
                ' becomes "Hit003", the last hit's name.
                sOriginalBody = sOriginalBody.Replace("HREF=#Hit" & (999 + nLastHit).ToString().Substring(1), "HREF=#Hit" & (999 + nCurrentHit).ToString().Substring(1))
                ' Continuing that example, the last hit's forward link "Hit004" becomes "Hit001",
                ' the first hit's name. The extra increment then leaves a one-number gap before
                ' the next term.
                sOriginalBody = sOriginalBody.Replace("HREF=#Hit" & (1000 + nCurrentHit).ToString().Substring(1), "HREF=#Hit" & (1000 + nLastHit).ToString().Substring(1))
                nCurrentHit += 1
            End If

            sDoc = sDoc.Substring(0, oPosition + 1) & sOriginalBody & sDoc.Substring(oBodyEndPosition)
            NetworkSecurity.FileWriteAllText(sFile, sDoc, Encoding.UTF8)
        End If

Cancel:

    End Sub

    ''' <summary>
    ''' Wraps each case-insensitive match in a "&lt;&lt;" link to the previous hit, a named anchor
    ''' with red bold text, and a "&gt;&gt;" link to the next hit. The matched text keeps its
    ''' original casing. Numbers come from adding 999, 1000 or 1001 and dropping the first digit, so
    ''' hit 1 gives back "000", name "001" and forward "002" while the sum stays at four digits.
    ''' </summary>
    Private Function SetHit(ByVal sOriginal As String, ByVal sSearchString As String, ByRef nCurrentHit As Integer) As String
        Dim nStartPosition As Integer
        Dim sNewText As String

        nStartPosition = sOriginal.IndexOf(sSearchString, 0, StringComparison.CurrentCultureIgnoreCase)
        Do While nStartPosition >= 0
            sNewText = sOriginal.Substring(0, nStartPosition)
            sNewText &= "<a HREF=#Hit" & (999 + nCurrentHit).ToString().Substring(1) & ">&lt;&lt;</a><a NAME=Hit" & (1000 + nCurrentHit).ToString().Substring(1) & "><Font Color=red><b>"
            sNewText &= sOriginal.Substring(nStartPosition, sSearchString.Length)
            sNewText &= "</b></Font></a><a HREF=#Hit" & (1001 + nCurrentHit).ToString().Substring(1) & ">&gt;&gt;</a>"
            nCurrentHit += 1
            ' A match that ends the string has nothing after it, so the loop stops instead of
            ' searching past the end.
            If nStartPosition + sSearchString.Length < sOriginal.Length Then
                sOriginal = sNewText & sOriginal.Substring(nStartPosition + sSearchString.Length)
                ' The next search starts after the inserted markup and the matched text, so the
                ' added tags and the same match are never scanned again.
                nStartPosition = sNewText.Length
                nStartPosition = sOriginal.IndexOf(sSearchString, nStartPosition, StringComparison.CurrentCultureIgnoreCase)
            Else
                sOriginal = sNewText
                nStartPosition = -1
            End If
        Loop
        SetHit = sOriginal
    End Function

    Private Sub gNextImage_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gNextImage.MouseUp
        RaiseEvent ShowNextDocument()
    End Sub

    Private Sub gPrevImage_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gPrevImage.MouseUp
        RaiseEvent ShowPreviousDocument()
    End Sub

    Private Sub PreviewControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If mbIsDocked = True Then
            iDockRight.Visibility = Visibility.Hidden
            iDockOut.Visibility = Visibility.Visible
        Else
            iDockOut.Visibility = Visibility.Hidden
            iDockRight.Visibility = Visibility.Visible
        End If

        ' In auto-show mode, next, previous and open start hidden and appear only while the mouse
        ' is over the header.
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Visibility.Hidden
            Me.gPrevImage.Visibility = Visibility.Hidden
            Me.ShowOpenIcon = False
        End If

        If Me.ShowActionDetails Then
            Me.spToggleCtrl.Visibility = Visibility.Visible
        Else
            Me.spToggleCtrl.Visibility = Visibility.Collapsed
        End If

        If Me.showCheckPreviewDocument Then
            Me.ChkPreviewDocument.Visibility = Visibility.Visible
        Else
            Me.ChkPreviewDocument.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub gDock_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gDock.MouseUp
        RaiseEvent DockToggle()
    End Sub


    Private Sub btnSearchInDoc_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchInDoc.Click
        SearchInDoc()
    End Sub

    Private Sub txtSearchInDoc_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchInDoc.KeyUp
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            SearchInDoc()
        End If
    End Sub

    ''' <summary>
    ''' The typed text is split into terms, the reload flag is set, and PreviewFile is called again
    ''' with the same stored name, path, type, id and track reference.
    ''' </summary>
    Private Sub SearchInDoc()

        Me.SearchText = New List(Of String)

        Me.mbReload = True

        Dim sText As String = txtSearchInDoc.Text
        Me.SearchText = Globals.SplitSearchStrings(sText)
        Call PreviewFile(Me.msPreviewDocName, Me.msPreviewDoc, Me.msPreviewDocType, Me.msPreviewIMDocID, Me.mnPreviewTrackReference)
    End Sub

    Private Sub mnuShowSearch_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowSearch.Click
        ' Hiding the search panel clears the terms and re-previews the document. Showing it only
        ' moves focus to the search box.
        If Me.gSearch.Visibility = Visibility.Visible Then
            Me.SearchText = Nothing
            Me.gSearch.Visibility = Visibility.Collapsed
            Me.mbReload = True
            Call PreviewFile(Me.msPreviewDocName, Me.msPreviewDoc, Me.msPreviewDocType, Me.msPreviewIMDocID, Me.mnPreviewTrackReference)
        Else
            Me.gSearch.Visibility = Visibility.Visible
            Try
                Call Me.txtSearchInDoc.Focus()
            Catch
            End Try
        End If
    End Sub

    Private Sub gPreviewHeader_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles gPreviewHeader.MouseEnter
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Visibility.Visible
            Me.gPrevImage.Visibility = Visibility.Visible
            Me.ShowOpenIcon = True
        End If
    End Sub

    Private Sub gPreviewHeader_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles gPreviewHeader.MouseLeave
        If Me.AutoShowNavigationButtons Then
            Me.gNextImage.Visibility = Visibility.Hidden
            Me.gPrevImage.Visibility = Visibility.Hidden
            Me.ShowOpenIcon = False
        End If
    End Sub

    Private Sub gOpenDoc_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gOpenDoc.MouseUp
        ' Only a left-button release opens the document, and only when an original path is stored.
        If e.ChangedButton = MouseButton.Left AndAlso Not String.IsNullOrEmpty(Me.msPreviewOriginal) Then
            RaiseEvent OpenDocument(Me.msPreviewIMDocID, Me.msPreviewOriginal, Me.msPreviewDocType, Me.msPreviewDocName, Me.mnPreviewTrackReference)
        End If
    End Sub

    Private Sub iPinSet_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iPinSet.MouseUp
        RaiseEvent PinThis()
    End Sub

    Private Sub iUnPin_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iUnPin.MouseUp
        RaiseEvent UnpinThis()
    End Sub

    ''' <summary>
    ''' The 32-digit GUID name keeps each text preview in its own file. The folder is created if it
    ''' is missing. Empty or null text becomes a single space before HTML-encoding, and the full
    ''' path of the written .html file is returned.
    ''' </summary>
    Public Function CreatePreviewFileForText(ByVal sText As String) As String
        Dim sName As String

        sName = Guid.NewGuid().ToString("N")
        If System.IO.Directory.Exists(Me.msTempFolder) = False Then
            System.IO.Directory.CreateDirectory(Me.msTempFolder)
        End If
        If String.IsNullOrEmpty(sText) Then
            sText = " "
        End If
        sText = Globals.HTMLEncode(sText)
        NetworkSecurity.FileWriteAllText(Me.msTempFolder & "\" & sName & ".html", sText)
        Return Me.msTempFolder & "\" & sName & ".html"
    End Function

    Private Sub ChkPreviewDocument_Checked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Checked
        RaiseEvent CheckedPreviewDocument()
    End Sub

    Private Sub ChkPreviewDocument_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkPreviewDocument.Unchecked
        RaiseEvent UncheckedPreviewDocument()
    End Sub


#Region "Properties"
    Public ReadOnly Property IsShowingContextMenu As Boolean
        Get
            If Me.gPreviewHeader.ContextMenu.IsOpen = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Property NextButtonVisibility As Visibility
        Get
            Return Me.gNextImage.Visibility
        End Get
        Set(value As Visibility)
            Me.gNextImage.Visibility = value
        End Set
    End Property

    Public Property PreviousButtonVisibility As Visibility
        Get
            Return Me.gPrevImage.Visibility
        End Get
        Set(value As Visibility)
            Me.gPrevImage.Visibility = value
        End Set
    End Property

    Public Property ToggleButtonVisibility As Visibility
        Get
            Return Me.spToggleCtrl.Visibility
        End Get
        Set(value As Visibility)
            Me.spToggleCtrl.Visibility = value
        End Set
    End Property

    Public Property PreviewDocumentChecked As Boolean
        Get
            Return Me.ChkPreviewDocument.IsChecked.Value
        End Get
        Set(value As Boolean)
            Me.ChkPreviewDocument.IsChecked = value
        End Set
    End Property


    ''' <summary>
    ''' Reading this property has a side effect: a header that is Hidden is switched to Collapsed
    ''' and reported as False.
    ''' </summary>
    Public Property ShowPreviewHeader As Boolean
        Get
            If Me.gPreviewHeader.Visibility = Visibility.Visible Then
                Return True
            Else
                Me.gPreviewHeader.Visibility = Visibility.Collapsed
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Me.gPreviewHeader.Visibility = Visibility.Visible
            Else
                Me.gPreviewHeader.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property PreviewBorderBrush As Brush
        Get
            Return Me.bPreviewBorder.BorderBrush
        End Get
        Set(value As Brush)
            Me.bPreviewBorder.BorderBrush = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Copies the thread keys to a list first, so dead threads can be removed without changing the
    ''' collection being enumerated. In most of the failure branches the whole dictionary is
    ''' replaced and the method returns without starting a stopwatch. At the end, the current
    ''' thread's stopwatch is restarted, or a new running one is added.
    ''' </summary>
    Private Sub DoStartStopwatch(ByVal oCurrentThread As Thread)
        Dim oThreadList As List(Of Thread)
        Dim i As Integer
        Dim nTotalThreads As Integer
        Dim oThread As Thread

        oThreadList = Nothing
        Try
            oThreadList = oSWs.Keys.ToList()
        Catch
            oSWs = New Dictionary(Of Thread, Stopwatch)
            Return
        End Try

        i = 0
        nTotalThreads = 0

        If oThreadList IsNot Nothing Then
            Try
                nTotalThreads = oThreadList.Count
            Catch
                oSWs = New Dictionary(Of Thread, Stopwatch)
                Return
            End Try
            Do While i < nTotalThreads
                oThread = Nothing
                Try
                    oThread = oThreadList.Item(i)
                Catch
                    oSWs = New Dictionary(Of Thread, Stopwatch)
                    Return
                End Try
                If oThread IsNot Nothing Then
                    Try
                        If oThread.IsAlive = False Then
                            Try
                                oSWs.Remove(oThread)
                            Catch
                                oSWs = New Dictionary(Of Thread, Stopwatch)
                                Return
                            End Try ' we don't really care if this fails
                        End If
                    Catch
                    End Try
                Else
                    ' A null key also replaces the dictionary, but the loop carries on through the
                    ' copied list.
                    oSWs = New Dictionary(Of Thread, Stopwatch)
                End If
                i += 1
            Loop
            If oSWs.ContainsKey(oCurrentThread) Then
                Dim oSW As Stopwatch

                oSW = Nothing
                Try
                    oSW = oSWs(oCurrentThread)
                Catch
                End Try

                If oSW IsNot Nothing Then
                    oSW.Restart()
                End If
            Else
                Try
                    oSWs.Add(oCurrentThread, Stopwatch.StartNew())
                Catch
                    Try
                        oSWs = New Dictionary(Of Thread, Stopwatch)
                    Catch
                    End Try
                    Try
                        oSWs.Add(oCurrentThread, Stopwatch.StartNew())
                    Catch
                    End Try
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Invoke runs synchronously on the dispatcher's thread, so Thread.CurrentThread inside the
    ''' lambda, which becomes the dictionary key, is the dispatcher's thread. Nothing is started
    ''' when moDispatcher is Nothing.
    ''' </summary>
    Private Sub StartStopwatch()
        If moDispatcher IsNot Nothing Then
            moDispatcher.Invoke(Sub()
                                    Call DoStartStopwatch(Thread.CurrentThread)
                                End Sub, DispatcherPriority.Normal)
        End If
    End Sub


    ''' <summary>
    ''' Returns 5000 on any thread other than PreviewValues.oCurrentThread, and 0 when that thread
    ''' has no stopwatch. CInt raises an OverflowException once the elapsed time passes
    ''' Integer.MaxValue milliseconds, about 24.8 days.
    ''' </summary>
    Private Sub GetStopwatchMilliseconds(ByRef nMilliseconds As Integer)
        If Thread.CurrentThread Is PreviewValues.oCurrentThread Then
            If oSWs.ContainsKey(Thread.CurrentThread) Then
                Dim oSW As Stopwatch

                oSW = oSWs(Thread.CurrentThread)
                nMilliseconds = CInt(oSW.ElapsedMilliseconds)
            Else
                nMilliseconds = 0
            End If
        Else
            nMilliseconds = 5000
        End If
    End Sub

End Class
