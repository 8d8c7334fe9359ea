' Rewrites Office Open XML packages in place by treating each one as a zip archive: a selected XML
' part is extracted into a temporary folder, edited on disk, pushed back with UpdateFile, and the
' archive is saved over the original path. MergeDocXRuns and MergeXlsXRuns choose which parts to
' extract and pass each one to MergeXMLRuns. MergeXMLRuns joins neighbouring text runs so that
' bracket or brace tokens split across runs end up in one text node. CreateTempPath builds the
' dated working folder those steps extract into. IsValidZip, GetEvlavelXML and SetEvlavelXML open
' the same archive type to test it, read the evlavel.xml part, or stamp it and save. Every
' function that opens a LanneVan.ZipFile disposes it in a Finally block and returns its outcome
' instead of throwing, except where noted.
Imports System.IO
Imports System.Xml
Imports GarlaZo

Partial Public Class DocManager
#Region "Private Shared Functions"
    ''' <summary>
    ''' Processes the main document part, then numbered headers, then numbered footers, then
    ''' footnotes, endnotes, comments and commentsExtended, in that order. Each stage runs only
    ''' while oException is still Nothing, so the first failure skips every later stage and the
    ''' final Save. It returns that first exception, or Nothing. MergeXMLRuns returns Nothing on
    ''' every path shown, so a failure inside it reaches oException only as a thrown exception
    ''' caught by the surrounding Try.
    ''' </summary>
    Private Shared Function MergeDocXRuns(ByVal sPath As String, ByVal sTempFolder As String) As Exception
        Dim oZipFile As LanneVan.ZipFile = Nothing
        Dim oException As Exception = Nothing

        ' If the constructor throws, oZipFile stays Nothing. Every later use of it is gated on
        ' oException, and the Finally block checks it for Nothing before disposing.
        Try
            oZipFile = New LanneVan.ZipFile(sPath)
        Catch oEx As Exception
            oException = oEx
        End Try

        '/// Combine Runs in document.xml
        If oException Is Nothing Then
            Try
                ' The entry is extracted under sTempFolder\word\, so the Path.Combine below points
                ' at the extracted copy. The part is merged and written back only when that file
                ' exists.
                oZipFile.ExtractSelectedEntry("word\document.xml", sTempFolder)
                Dim sDoc As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sDoc) Then
                    oException = MergeXMLRuns(sDoc, sTempFolder, "", "", "docx")
                    ' MergeXMLRuns has already saved the edited XML over the extracted file, so
                    ' UpdateFile must come after it to pick up the merged text.
                    oZipFile.UpdateFile(sTempFolder, "word", "document.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        '/// Combine Runs in header file(s)
        If oException Is Nothing Then
            Try
                ' Header parts are probed as header1.xml, header2.xml and so on, and the loop
                ' stops at the first missing number. For example, with header1, header2 and
                ' header4 present, header4 is never processed.
                Dim i As Integer = 1
                Do
                    Dim sHead As String = "header" & i.ToString & ".xml"
                    oZipFile.ExtractSelectedEntry("word\" & sHead, sTempFolder)
                    Dim sFile As String = Path.Combine(sTempFolder, "word\" & sHead)
                    If NetworkSecurity.FileExists(sFile) Then
                        oException = MergeXMLRuns(sFile, sTempFolder, "", "", "docx")
                        oZipFile.UpdateFile(sTempFolder, "word", sHead)
                        i += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If

        '/// Combine Runs in footer file(s)
        If oException Is Nothing Then
            Try
                ' Footers use the same numbering probe as headers and also stop at the first gap
                ' in the sequence.
                Dim i As Integer = 1
                Do
                    Dim sFoot As String = "footer" & i.ToString & ".xml"
                    oZipFile.ExtractSelectedEntry("word\" & sFoot, sTempFolder)
                    Dim sFile As String = Path.Combine(sTempFolder, "word\" & sFoot)
                    If NetworkSecurity.FileExists(sFile) Then
                        oException = MergeXMLRuns(sFile, sTempFolder, "", "", "docx")
                        oZipFile.UpdateFile(sTempFolder, "word", sFoot)
                        i += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If

        '/// Combine Runs in footnotes.xml
        If oException Is Nothing Then
            Try
                oZipFile.ExtractSelectedEntry("word\footnotes.xml", sTempFolder)
                Dim sFoot As String = Path.Combine(sTempFolder, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sFoot) Then
                    oException = MergeXMLRuns(sFoot, sTempFolder, "", "", "docx")
                    oZipFile.UpdateFile(sTempFolder, "word", "footnotes.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        '/// Combine Runs in endnotes.xml
        If oException Is Nothing Then
            Try
                oZipFile.ExtractSelectedEntry("word\endnotes.xml", sTempFolder)
                Dim sFile As String = Path.Combine(sTempFolder, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sFile) Then
                    oException = MergeXMLRuns(sFile, sTempFolder, "", "", "docx")
                    oZipFile.UpdateFile(sTempFolder, "word", "endnotes.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        '/// Combine Runs in comments.xml
        If oException Is Nothing Then
            Try
                oZipFile.ExtractSelectedEntry("word\comments.xml", sTempFolder)
                Dim sFile As String = Path.Combine(sTempFolder, "word\comments.xml")
                If NetworkSecurity.FileExists(sFile) Then
                    oException = MergeXMLRuns(sFile, sTempFolder, "", "", "docx")
                    oZipFile.UpdateFile(sTempFolder, "word", "comments.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        ' commentsExtended.xml goes through the same docx merge, using the w namespace prefix.
        If oException Is Nothing Then
            Try
                oZipFile.ExtractSelectedEntry("word\commentsExtended.xml", sTempFolder)
                Dim sFile As String = Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sFile) Then
                    oException = MergeXMLRuns(sFile, sTempFolder, "", "", "docx")
                    oZipFile.UpdateFile(sTempFolder, "word", "commentsExtended.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        ' Save runs only when no stage failed. Errors from Dispose are swallowed so the exception
        ' returned stays the first real failure.
        Try
            If oException Is Nothing Then oZipFile.Save(sPath)
        Catch ex As Exception
            oException = ex
        Finally
            If Not oZipFile Is Nothing Then
                Try
                    oZipFile.Dispose()
                Catch ex As Exception
                End Try
                oZipFile = Nothing
            End If
        End Try

        Return oException
    End Function

    ''' <summary>
    ''' For spreadsheets, only the shared string table is merged, using the s namespace prefix.
    ''' Opening, saving and disposing follow the same pattern as MergeDocXRuns.
    ''' </summary>
    Private Shared Function MergeXlsXRuns(ByVal sPath As String, ByVal sTempFolder As String) As Exception
        Dim oZipFile As LanneVan.ZipFile = Nothing
        Dim oException As Exception = Nothing

        Try
            oZipFile = New LanneVan.ZipFile(sPath)
        Catch oEx As Exception
            oException = oEx
        End Try

        '/// Combine Runs in sharedStrings.xml
        If oException Is Nothing Then
            Try
                oZipFile.ExtractSelectedEntry("xl\sharedStrings.xml", sTempFolder)
                Dim sDoc As String = Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sDoc) Then
                    oException = MergeXMLRuns(sDoc, sTempFolder, "", "", "xlsx")
                    oZipFile.UpdateFile(sTempFolder, "xl", "sharedStrings.xml")
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If

        Try
            If oException Is Nothing Then oZipFile.Save(sPath)
        Catch ex As Exception
            oException = ex
        Finally
            If Not oZipFile Is Nothing Then
                Try
                    oZipFile.Dispose()
                Catch ex As Exception
                End Try
                oZipFile = Nothing
            End If
        End Try

        Return oException
    End Function

    ''' <summary>
    ''' Loads the XML file at sPath and runs one merge pass per token pair, in pair order, so later
    ''' passes see the runs already joined by earlier ones. It then saves the document back over the
    ''' same path. An sTypeOfDoc other than "docx" or "xlsx" runs neither branch and re-saves the
    ''' file unchanged. A missing file returns Nothing without any work, the same result as success.
    ''' sTempFolder is not used here.
    ''' </summary>
    Private Shared Function MergeXMLRuns(ByVal sPath As String, ByVal sTempFolder As String, ByVal sStartToken As String, ByVal sEndToken As String, ByVal sTypeOfDoc As String) As Exception
        If NetworkSecurity.FileExists(sPath) Then
            Dim oXMLDocument As XmlDocument = New XmlDocument
            oXMLDocument.Load(sPath)
            '/// Create the NamespaceManager.
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(oXMLDocument.NameTable)
            If sTypeOfDoc = "docx" Then
                '/// Add the namespace.
                nsmgr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            ElseIf sTypeOfDoc = "xlsx" Then
                nsmgr.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
            End If

            Dim aStartTokens() As String
            Dim aEndTokens() As String
            ' The pairs "[" with "]" and "{" with "}" are always checked. A custom pair is
            ' appended as a third entry, and sEndToken is paired with sStartToken by index. The
            ' callers in this file pass empty strings, so only the two built-in pairs are used
            ' there.
            If String.IsNullOrEmpty(sStartToken) Then
                aStartTokens = {"[", "{"}
                aEndTokens = {"]", "}"}
            Else
                aStartTokens = {"[", "{", sStartToken}
                aEndTokens = {"]", "}", sEndToken}
            End If

            For iToken As Integer = 0 To aStartTokens.Count - 1
                If sTypeOfDoc = "docx" Then
                    Dim sCurrentStartToken As String = aStartTokens(iToken)
                    Dim sCurrentEndToken As String = aEndTokens(iToken)

                    '/// the trick to determine if runs need to be merged
                    '/// could be in the same paragraph or different
                    '/// paragraphs
                    '/// get paragraphs that contain the token
                    '/// if found, then merge all runs that contain the token
                    Dim i As Integer = 0
                    Dim oParagraphList As New List(Of XmlElement)

                    ' Selects every w:t whose first text node contains either token of the current
                    ' pair. These text nodes are used only to find their paragraphs.
                    For Each oNode As XmlElement In oXMLDocument.SelectNodes(".//w:t[contains(text(), """ & Replace(sCurrentStartToken, """", """""") & """) or contains(text(), """ & Replace(sCurrentEndToken, """", """""") & """)]", nsmgr)
                        '/// get paragraph, if any
                        Dim oParagraph As XmlElement = Nothing
                        If oNode.ParentNode IsNot Nothing Then
                            oParagraph = TryCast(oNode.ParentNode, XmlElement)
                        End If

                        ' The expected shape is w:t inside w:r inside w:p. A run whose parent is
                        ' something else, such as a hyperlink or content control, fails the w:p
                        ' test below and is left out. Element names are compared with the literal
                        ' w: prefix.
                        If oParagraph IsNot Nothing AndAlso oParagraph.Name = "w:r" Then
                            '/// grab the paragraph of the run
                            If oParagraph.ParentNode Is Nothing Then
                                oParagraph = Nothing
                            Else
                                oParagraph = TryCast(oParagraph.ParentNode, XmlElement)
                            End If
                        End If

                        If oParagraph IsNot Nothing AndAlso oParagraph.Name <> "w:p" Then
                            oParagraph = Nothing
                        End If

                        ' List.Contains compares references, so each paragraph is processed once
                        ' per token pair even when several of its text nodes match.
                        If oParagraph IsNot Nothing AndAlso Not oParagraphList.Contains(oParagraph) Then
                            oParagraphList.Add(oParagraph)
                        End If
                    Next

                    ' Within a chosen paragraph, every run of consecutive runs with identical
                    ' formatting is merged, not only the runs holding the token.
                    Dim j As Integer = 0
                    i = 0
                    While i < oParagraphList.Count
                        Dim oParagraph As XmlElement = oParagraphList(i)
                        j = 0
                        Dim sLastRun As String = String.Empty
                        ' iRunCount counts direct w:r children and is reduced whenever a run is
                        ' removed. The run list is queried again on each pass so that index j
                        ' keeps pointing at live runs after a removal.
                        Dim iRunCount As Integer = oParagraph.SelectNodes("w:r", nsmgr).Count
                        Dim oTextElement As XmlText = Nothing

                        '/// selected runs to be combined
                        '/// build the combine text
                        '/// if run is combined, then remove
                        '/// leave the first run as is
                        '/// so that formatting is keep the
                        While j < iRunCount
                            Dim oRun As XmlElement = oParagraph.SelectNodes("w:r", nsmgr).Item(j)
                            ' The clone with its w:t removed serves as a formatting signature: it
                            ' keeps the run properties and any other children. Two runs whose
                            ' signatures match are treated as joinable.
                            Dim oTempRun As XmlElement = oRun.Clone
                            Dim oRunText As XmlElement = Nothing
                            Try
                                oRunText = oTempRun.SelectSingleNode("w:t", nsmgr)
                            Catch
                            End Try
                            ' A run with no w:t, such as a tab or break run, resets sLastRun, so
                            ' runs on either side of it are never joined.
                            If oRunText Is Nothing Then
                                sLastRun = String.Empty
                                j += 1
                                Continue While
                            Else
                                oTempRun.RemoveChild(oTempRun.SelectSingleNode("w:t", nsmgr))
                            End If

                            Dim sCurrentRun As String = oTempRun.OuterXml
                            '/// work around remove lastRenderedPageBreak
                            sCurrentRun = sCurrentRun.Replace("<w:lastRenderedPageBreak />", "")
                            ' Example: the runs "[Na" and "me]" have equal signatures. The first
                            ' starts a group and its text node becomes oTextElement. The second
                            ' matches, so its text is appended to give "[Name]", the second run is
                            ' removed, and iRunCount drops from 2 to 1, which ends the loop.
                            If sCurrentRun <> sLastRun Then
                                '/// beginning of a combine or start a new set of runs
                                sLastRun = sCurrentRun
                                Dim oFirstRun As XmlElement = oRun

                                Dim oFirstRunText As XmlElement = Nothing
                                Try
                                    oFirstRunText = oFirstRun.SelectSingleNode("w:t", nsmgr)
                                Catch
                                End Try
                                ' If the first run's w:t has no text node, oTextElement stays
                                ' Nothing, and the following runs with the same signature are
                                ' stepped over rather than merged.
                                oTextElement = Nothing
                                If oFirstRunText IsNot Nothing Then
                                    oTextElement = TryCast(oFirstRunText.ChildNodes.Item(0), XmlText)
                                End If
                                j += 1
                            Else
                                If oTextElement IsNot Nothing Then
                                    Dim oMergeRunText As XmlElement = Nothing
                                    Try
                                        oMergeRunText = oRun.SelectSingleNode("w:t", nsmgr)
                                    Catch
                                    End Try
                                    Dim oTextElementToMerge As XmlText = Nothing
                                    If oMergeRunText IsNot Nothing Then
                                        Try
                                            oTextElementToMerge = TryCast(oMergeRunText.ChildNodes.Item(0), XmlText)
                                        Catch
                                        End Try
                                    End If
                                    If oTextElementToMerge IsNot Nothing Then
                                        ' j is not advanced after the removal, because the next
                                        ' run moves down into index j. The absorbed run's own w:t
                                        ' attributes are discarded along with it.
                                        oTextElement.InnerText = oTextElement.InnerText & oTextElementToMerge.InnerText
                                        oParagraph.RemoveChild(oRun)
                                        iRunCount -= 1
                                    Else
                                        ' A matching run whose w:t has no text node is kept and
                                        ' skipped.
                                        j += 1
                                    End If
                                Else
                                    j += 1
                                End If
                            End If
                        End While
                        i += 1
                    End While
                End If

                If sTypeOfDoc = "xlsx" Then
                    '/// the trick to determine if runs need to be merged
                    '/// could be in the same paragraph or different
                    '/// paragraphs
                    '/// get paragraphs that contain the token
                    '/// if found, then merge all runs that contain the token
                    For Each oNode As XmlElement In oXMLDocument.SelectNodes("*/s:si", nsmgr)
                        Dim bCombine As Boolean = False
                        Dim sCurrentStartToken As String = aStartTokens(iToken)
                        Dim sCurrentEndToken As String = aEndTokens(iToken)

                        Dim oTest As XmlNodeList = oNode.SelectNodes("*/s:t[contains(text(), """ & Replace(sCurrentStartToken, """", """""") & """)]", nsmgr)
                        If oTest.Count > 0 Then
                            ' Finds the index of the first run whose first text node contains the
                            ' start token. When no run contains it, i ends equal to iRunCount.
                            Dim iRunCount As Integer = oNode.SelectNodes("s:r", nsmgr).Count
                            Dim oRun As XmlElement
                            Dim oRunText As XmlText
                            Dim i As Integer = 0
                            While i < iRunCount
                                oRun = oNode.SelectNodes("s:r", nsmgr).Item(i)
                                oRunText = TryCast(oRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                If Not oRunText Is Nothing AndAlso oRunText.InnerText.IndexOf(sCurrentStartToken) > -1 Then
                                    '/// found it
                                    Exit While
                                End If
                                i += 1
                            End While

                            If iRunCount > 0 Then
                                oRun = oNode.SelectNodes("s:r", nsmgr).Item(i)
                                oRunText = TryCast(oRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                ' bCombine is set when the start token occurs twice in that run.
                                ' For example, in "[a] [b" the first "[" is at 0 and the search
                                ' from 1 finds the second at 4. That switches the loop below to
                                ' merging through to the end of the cell.
                                Dim iLocation As Integer = oRunText.InnerText.IndexOf(sCurrentStartToken)
                                If oRunText.InnerText.IndexOf(sCurrentStartToken, iLocation + 1) > -1 Then
                                    bCombine = True
                                End If
                            End If

                            While i < iRunCount
                                oRun = oNode.SelectNodes("s:r", nsmgr).Item(i)
                                oRunText = TryCast(oRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                ' Runs that already contain the end token are left alone.
                                ' Otherwise the text of this run and the runs after it is
                                ' accumulated, starting at k = i.
                                If Not oRunText Is Nothing AndAlso oRunText.InnerText.IndexOf(sCurrentEndToken) < 0 Then
                                    '/// build the combine text
                                    Dim sCombineText As String = String.Empty
                                    Dim k As Integer = i
                                    While k < iRunCount
                                        Dim oTempRun As XmlElement = oNode.SelectNodes("s:r", nsmgr).Item(k)
                                        oRunText = TryCast(oTempRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                        sCombineText &= oRunText.InnerText

                                        If bCombine = False Then
                                            '/// found start token, look for end token
                                            If sCombineText.IndexOf(sCurrentEndToken) >= 0 Then
                                                '/// found end token
                                                If oRunText.InnerText.IndexOf(sCurrentStartToken) > -1 Then
                                                    '/// found the start token, its combineable
                                                    bCombine = True
                                                    ' Reaching the end token in a run that also opens a
                                                    ' new start token turns on bCombine, so the rest of
                                                    ' the cell is gathered into run i.
                                                    k += 1
                                                Else
                                                    '/// did not the start token, replace the text
                                                    '/// and remove the extra elements in the cell
                                                    oRunText = TryCast(oRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                                    ' Example: for the runs "[Na", "m" and "e] x", the
                                                    ' end token first appears at k = 2 and that run has
                                                    ' no "[". Run i becomes "[Name] x", runs 2 and 1 are
                                                    ' removed, and iRunCount drops from 3 to 1.
                                                    oRunText.InnerText = sCombineText

                                                    ' Runs are removed from index k downwards to i + 1,
                                                    ' so the indexes still to be removed are not shifted
                                                    ' by earlier removals. Run i and its formatting are
                                                    ' kept.
                                                    While k > i
                                                        oTempRun = oNode.SelectNodes("s:r", nsmgr).Item(k)
                                                        oTempRun.ParentNode.RemoveChild(oTempRun)

                                                        k -= 1
                                                        iRunCount -= 1
                                                    End While

                                                    Exit While
                                                End If
                                            Else
                                                '/// no end token, keep looping
                                                k += 1
                                            End If
                                        Else
                                            '/// looking for end token
                                            If k = (iRunCount - 1) Then
                                                '/// last run in this cell
                                                oRunText = TryCast(oRun.SelectSingleNode("s:t", nsmgr).ChildNodes.Item(0), XmlText)
                                                ' In combine mode, reaching the last run writes all
                                                ' text from run i to the end of the cell into run i,
                                                ' and every later run is then removed.
                                                oRunText.InnerText = sCombineText

                                                While k > i
                                                    oTempRun = oNode.SelectNodes("s:r", nsmgr).Item(k)
                                                    oTempRun.ParentNode.RemoveChild(oTempRun)

                                                    k -= 1
                                                    iRunCount -= 1
                                                End While

                                                Exit While
                                            Else
                                                k += 1
                                            End If
                                        End If
                                    End While
                                End If
                                ' After a merge, the reduced iRunCount ends or shortens the scan
                                ' of this cell.
                                i += 1
                            End While
                        End If
                    Next
                End If
            Next

            ' The merged XML overwrites the extracted copy. The caller must then push it back into
            ' the archive.
            oXMLDocument.Save(sPath)
            Return Nothing
        End If


        Return Nothing
    End Function

    ''' <summary>
    ''' Builds LocalApplicationData\SolveTra\Temp\yyyyMMdd\HHmmss and returns it in Output. On
    ''' failure the exception code and exception are set, Output is not set here, and CurrentAction
    ''' holds the last step started.
    ''' </summary>
    Private Shared Function CreateTempPath() As DocManagerResult
        ' The DocManagerResult carries either the final folder path in Output or the error
        ' details.
        Dim oResult As New DocManagerResult
        Dim sTempPath As String = String.Empty

        oResult.CurrentAction = "Check Temporary Path Location"
        Try
            sTempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            Return oResult
        End Try

        oResult.CurrentAction = "Check Temporary Path Location - Create app data path if it doesn't exist"
        Try
            '/// create root location if doesn't exist
            sTempPath = IO.Path.Combine(sTempPath, "SolveTra")
            ' The SolveTra and Temp levels are created only when missing, so repeated calls reuse
            ' them.
            If NetworkSecurity.DirectoryExists(sTempPath) = False Then
                NetworkSecurity.DirectoryCreate(sTempPath)
            End If
        Catch ex As Exception
            oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            Return oResult
        End Try


        ' The dated-folder and time-folder steps below do not update CurrentAction, so a failure
        ' in either one reports this step's text.
        oResult.CurrentAction = "Check Temporary Path Location - Create temp path if it doesn't exist"
        Try
            '/// create temp location if doesn't exist
            sTempPath = IO.Path.Combine(sTempPath, "Temp")
            If NetworkSecurity.DirectoryExists(sTempPath) = False Then
                NetworkSecurity.DirectoryCreate(sTempPath)
            End If
        Catch ex As Exception
            oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            Return oResult
        End Try

        '/// in the temp temp directory create a directory under it by date
        '/// and time
        Try
            Dim sFolder As String = String.Empty
            sFolder = Date.Now.ToString("yyyyMMdd")
            ' The enumeration is copied into a list before any deletions, so that removing folders
            ' does not disturb the sequence being read.
            Dim oDirectory As IEnumerable(Of String) = NetworkSecurity.DirectoryEnumerateDirectories(sTempPath)
            Dim aDirectories As List(Of String) = New List(Of String)
            For k As Integer = 0 To oDirectory.Count - 1
                aDirectories.Add(oDirectory(k))
            Next

            For k = 0 To aDirectories.Count - 1
                Dim sTemp As String = aDirectories(k)
                Try
                    ' Every folder under Temp other than today's dated folder is deleted
                    ' recursively, which prunes work left from earlier days on each call. A folder
                    ' that cannot be deleted is skipped so that building the path can continue.
                    If sTemp <> IO.Path.Combine(sTempPath, sFolder) Then
                        NetworkSecurity.DirectoryDelete(sTemp, True)
                    End If
                Catch ex As Exception
                    '/// cannot delete, probably other processes are still using it
                End Try
            Next

            sTempPath = IO.Path.Combine(sTempPath, sFolder)
            If NetworkSecurity.DirectoryExists(sTempPath) = False Then
                NetworkSecurity.DirectoryCreate(sTempPath)
            End If
        Catch ex As Exception
            oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            Return oResult
        End Try

        Try
            Dim sSub As String = String.Empty
            ' Example: a call at 14:05:09 ends in Temp\<yyyyMMdd>\140509. Two calls within the
            ' same second get the same folder, and the second simply reuses it.
            sSub = Date.Now.ToString("HHmmss")
            sTempPath = Path.Combine(sTempPath, sSub)
            If NetworkSecurity.DirectoryExists(sTempPath) = False Then
                NetworkSecurity.DirectoryCreate(sTempPath)
            End If
        Catch ex As Exception
            oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            Return oResult
        End Try

        '/// path 
        oResult.Output = sTempPath

        Return oResult
    End Function

    ''' <summary>
    ''' Returns True only when the archive opens and its IsValid reports True. A constructor failure
    ''' gives False. No return type is declared, so the result comes back as an Object holding a
    ''' Boolean. DebuggerHidden keeps the debugger from stepping into this method while it probes
    ''' the file.
    ''' </summary>
    <DebuggerHidden()>
    Private Shared Function IsValidZip(ByVal sPath As String)
        Dim oZipFile As LanneVan.ZipFile = Nothing

        Try
            oZipFile = New LanneVan.ZipFile(sPath)

            If oZipFile Is Nothing Then
                Return False
            End If

            ' The Finally block disposes the archive even though the value is returned from inside
            ' the Try.
            Return oZipFile.IsValid
        Catch oEx As Exception
            '/// file is not valid if we cannot open
            '/// the zip file
            Return False
        Finally
            If Not oZipFile Is Nothing Then
                Try
                    oZipFile.Dispose()
                Catch
                Finally
                    oZipFile = Nothing
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the parsed evlavel.xml from the package, or Nothing when the entry is absent or any
    ''' step fails; errors are not reported.
    ''' </summary>
    Private Shared Function GetEvlavelXML(ByVal sPath As String, ByVal sTempFolder As String) As XmlDocument
        Dim oZipFile As LanneVan.ZipFile = Nothing
        Dim oXMLContent As XmlDocument = Nothing

        Try
            oZipFile = New LanneVan.ZipFile(sPath)
            ' The entry is extracted to the root of sTempFolder, matching the path built on the
            ' next line.
            oZipFile.ExtractSelectedEntry("evlavel.xml", sTempFolder)
            Dim sKH As String = Path.Combine(sTempFolder, "evlavel.xml")
            If NetworkSecurity.FileExists(sKH) Then
                oXMLContent = New XmlDocument
                oXMLContent.Load(sKH)
            End If
        Catch
        Finally
            If Not oZipFile Is Nothing Then
                Try
                    oZipFile.Dispose()
                Catch
                Finally
                    oZipFile = Nothing
                End Try
            End If
        End Try

        Return oXMLContent
    End Function

    ''' <summary>
    ''' Writes a fresh evlavel.xml holding a lastevlavelsave stamp, registers it in _rels\.rels
    ''' first when the package lacks it, then saves the package and sets the file time. Returns the
    ''' exception, or Nothing.
    ''' </summary>
    Private Shared Function SetEvlavelXML(ByVal sPath As String, ByVal sTempFolder As String, ByVal bUTC As Boolean) As Exception
        Dim oZipFile As LanneVan.ZipFile = Nothing
        Dim oException As Exception = Nothing
        Dim bHasEvlavelXML As Boolean = False

        ' The archive stays open across all steps below, so the .rels change and the new
        ' evlavel.xml are written in a single Save.
        Try
            oZipFile = New LanneVan.ZipFile(sPath)
            oZipFile.ExtractSelectedEntry("evlavel.xml", sTempFolder)
            Dim sKH As String = Path.Combine(sTempFolder, "evlavel.xml")
            If NetworkSecurity.FileExists(sKH) Then
                bHasEvlavelXML = True
            End If

            '/// if the evlavel.xml in not found, then add it to the package
            '/// the rels file will also need to be updated
            Dim oXMLRels As XmlDocument = Nothing
            Dim oRel As XmlElement = Nothing
            Dim oAttribute As XmlAttribute = Nothing

            ' Only a package without evlavel.xml needs a relationship entry.
            If bHasEvlavelXML = False Then
                oZipFile.ExtractSelectedEntry("_rels\.rels", sTempFolder)
                oXMLRels = New XmlDocument
                oXMLRels.Load(Path.Combine(sTempFolder, "_rels\.rels"))
                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(oXMLRels.NameTable)

                '/// Add the namespace.
                nsmgr.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships")
                ' A relationship that already targets evlavel.xml is reused, so the entry is
                ' never duplicated in .rels.
                oRel = oXMLRels.SelectSingleNode("w:Relationships/w:Relationship[@Target=""evlavel.xml""]", nsmgr)
                If oRel Is Nothing Then
                    ' The new Id is one more than the largest numeric suffix among Ids that start
                    ' with "rId". A suffix that does not convert counts as 0 and is ignored. For
                    ' example, rId1, rId3 and rIdX give iRid = 3, so the new Id is rId4.
                    Dim iRid As Integer = 0
                    For Each oNode As XmlElement In oXMLRels.SelectNodes("w:Relationships/w:Relationship", nsmgr)
                        oAttribute = oNode.Attributes.GetNamedItem("Id")
                        If Not String.IsNullOrEmpty(oAttribute.Value) AndAlso oAttribute.Value.IndexOf("rId") = 0 Then
                            Dim sTemp As String = oAttribute.Value.Substring(3)
                            Dim iTemp As Integer = 0

                            Try
                                iTemp = CType(sTemp, Integer)
                            Catch
                            End Try

                            If iTemp <> 0 Then
                                If iTemp > iRid Then
                                    iRid = iTemp
                                End If
                            End If
                        End If
                    Next

                    ' The element is created in the relationships namespace so that it serializes
                    ' as a sibling of the existing Relationship elements.
                    oRel = oXMLRels.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships")
                    oXMLRels.SelectSingleNode("w:Relationships", nsmgr).AppendChild(oRel)

                    oAttribute = oXMLRels.CreateAttribute("Id")
                    oAttribute.Value = "rId" & (iRid + 1).ToString
                    oRel.Attributes.SetNamedItem(oAttribute)

                    oAttribute = oXMLRels.CreateAttribute("Type")
                    oAttribute.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/xml"
                    oRel.Attributes.SetNamedItem(oAttribute)

                    oAttribute = oXMLRels.CreateAttribute("Target")
                    oAttribute.Value = "evlavel.xml"
                    oRel.Attributes.SetNamedItem(oAttribute)

                    ' The edited .rels is saved to disk before UpdateFile so that the archive
                    ' receives the new relationship.
                    oXMLRels.Save(Path.Combine(sTempFolder, "_rels\.rels"))
                    oZipFile.UpdateFile(sTempFolder, "_rels\.rels")
                End If
            End If

            Dim oXMLContent As XmlDocument = New XmlDocument
            Dim oElement As XmlElement = oXMLContent.CreateElement("evlavel")
            oXMLContent.AppendChild(oElement)

            ' The same Date value stamps the attribute and later sets the file's last write time.
            ' With bUTC, only the attribute is converted to UTC, and the file time receives the
            ' unconverted value.
            Dim dtKHDate As Date = Date.Now
            oAttribute = oXMLContent.CreateAttribute("lastevlavelsave")
            If bUTC = True Then
                ' The format has 17 digits: date, time and milliseconds. For example, 14:05:09.123
                ' ends in 140509123.
                oAttribute.Value = dtKHDate.ToUniversalTime.ToString("yyyyMMddHHmmssfff")
            Else
                oAttribute.Value = dtKHDate.ToString("yyyyMMddHHmmssfff")
            End If
            oElement.Attributes.SetNamedItem(oAttribute)
            ' Any earlier content of evlavel.xml is replaced by this single element.
            oXMLContent.Save(sKH)

            ' GetDirectoryName(sKH) is sTempFolder, so UpdateFile reads the file that was just
            ' saved.
            oZipFile.UpdateFile(IO.Path.GetDirectoryName(sKH), "evlavel.xml")
            oZipFile.Save(sPath)
            ' The write time is set after Save, so the file's timestamp matches the stamp inside
            ' evlavel.xml rather than the moment of saving.
            NetworkSecurity.FileSetLastWriteTime(sPath, dtKHDate)
        Catch ex As Exception
            oException = ex
        Finally
            ' Errors from Dispose are swallowed so that they cannot replace the exception returned
            ' from the main steps.
            If Not oZipFile Is Nothing Then
                Try
                    oZipFile.Dispose()
                Catch
                Finally
                    oZipFile = Nothing
                End Try
            End If
        End Try

        Return oException
    End Function
#End Region
End Class
