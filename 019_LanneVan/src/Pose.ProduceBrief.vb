' Merges a list of brief documents into a single PDF, optionally with a bookmark tree of a root,
' one bookmark per section and one per document. The merged file is written to the temp folder
' under a timestamped name. It can then be converted to Word and moved into a target folder as
' Brief.pdf and Brief.docx. Problems are reported through the BriefInfoError event and the work
' carries on. ProduceBrief64 reads a document list from the temp folder as XML text and hands it
' to ProduceBrief64File.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports System.Linq

Imports System.IO.File
Imports System.Security.Cryptography

Imports PdfFileWriter

Imports Aspose.Pdf
Imports Aspose.Pdf.Facades
Imports Aspose.Zip

Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Collections

Partial Public Class Pose
    ''' <summary>
    ''' Shared, so handlers attach to the class itself and receive messages from every call of these
    ''' shared methods.
    ''' </summary>
    Public Shared Event BriefInfoMessage As BriefInfoMessageEventHandler
#Region "Brief CA"

    ''' <summary>
    ''' Returns a path with no extension, either sToFolder plus "Brief" or the temp folder plus the
    ''' timestamped name, so callers append ".pdf" or ".docx" themselves. The path is returned even
    ''' when earlier steps failed.
    ''' </summary>
    Public Shared Function ProduceBrief(ByVal oBriefDocuments As List(Of BriefDocument), ByVal sTOC As String, ByVal sToFolder As String, ByVal bWord As Boolean, ByVal bPDF As Boolean, ByVal bPDFBookmarks As Boolean) As String
        ' Runs before any Aspose object is created in this method.
        GetPDFLicence()

        Dim sFilename As String = String.Empty
        Dim oPDFBookmarks As Aspose.Pdf.Facades.Bookmarks = Nothing
        Dim oPDFBookmark As Aspose.Pdf.Facades.Bookmark = Nothing
        Dim oSectionBookmark As Aspose.Pdf.Facades.Bookmark = Nothing
        Dim oSectionBookmarks As Aspose.Pdf.Facades.Bookmarks = Nothing
        Dim oPDFEditor As Aspose.Pdf.Facades.PdfBookmarkEditor = Nothing
        Dim oPDF As Aspose.Pdf.Document = Nothing
        Dim oPDFAdd As Aspose.Pdf.Document = Nothing
        Dim oArrayOfPDFs As New System.Collections.Generic.List(Of Aspose.Pdf.Document)

        ' The timestamp has second resolution, so two briefs produced within the same second share
        ' a name and the later save overwrites the earlier file.
        Dim sBriefFilename = "Brief" & Now().ToString("yyyyMMddHHmmss")

        Try

            ' The root "Brief" bookmark points at page 1. The sections gathered in
            ' oSectionBookmarks are hung under it once all documents are merged.
            If (bPDFBookmarks) Then

                oPDFBookmark = New Aspose.Pdf.Facades.Bookmark
                oPDFBookmark.Action = "GoTo"
                oPDFBookmark.PageNumber = 1
                oPDFBookmark.Title = "Brief"

                oPDFBookmarks = New Aspose.Pdf.Facades.Bookmarks

                oSectionBookmarks = New Aspose.Pdf.Facades.Bookmarks

            End If

            oPDF = New Aspose.Pdf.Document

            ' iLastSection starts at -1 so the first document always opens a section.
            ' iDocInSection numbers documents within a section from 1.
            Dim iDocCount As Integer = oBriefDocuments.Count
            Dim iDocCounter As Integer = 0
            Dim iLastSection As Integer = -1
            Dim iDocInSection As Integer = 0

            While iDocCounter < iDocCount
                Dim oBriefDocument As BriefDocument = Nothing
                oPDFAdd = Nothing
                Try

                    oBriefDocument = oBriefDocuments(iDocCounter)

                    ' A new section is detected only by comparing each entry with the one before
                    ' it, so the list must be grouped by nSection. A section number that reappears
                    ' later gets a second section bookmark and restarts its numbering at 1.
                    If oBriefDocument.nSection <> iLastSection Then
                        iDocInSection = 0
                        If (bPDFBookmarks) Then


                            ' Before a new section starts, the document bookmarks collected for
                            ' the previous section become that section bookmark's children.
                            If (Not (oSectionBookmark Is Nothing)) And (Not (oPDFBookmarks Is Nothing)) Then
                                oSectionBookmark.ChildItems = oPDFBookmarks
                            End If

                            oPDFBookmarks = New Aspose.Pdf.Facades.Bookmarks
                            oSectionBookmark = New Aspose.Pdf.Facades.Bookmark
                            oSectionBookmark.Action = "GoTo"
                            ' Page 0 is a placeholder until the first document of the section
                            ' supplies its real start page.
                            oSectionBookmark.PageNumber = 0
                            oSectionBookmark.Title = oBriefDocument.sSection

                            oSectionBookmarks.Add(oSectionBookmark)
                        End If

                        ' The table of contents is inserted whenever the section number rises from
                        ' zero or below to above zero. For sections 0, 0, 1 it goes before the
                        ' first section-1 document. For sections 1, 0, 2 it is inserted twice.
                        If iLastSection <= 0 And oBriefDocument.nSection > 0 Then
                            Try
                                Try
                                    If (System.IO.File.Exists(sTOC)) Then

                                        oPDFAdd = New Aspose.Pdf.Document(sTOC)

                                        ' Source documents are kept open in oArrayOfPDFs until the
                                        ' merged document has been saved, and are disposed only
                                        ' after that.
                                        oArrayOfPDFs.Add(oPDFAdd)

                                        oPDF.Pages.Add(oPDFAdd.Pages)
                                    End If
                                Catch ex As Exception
                                    RaiseEvent BriefInfoError("Error creating TOC file", ex)
                                End Try
                            Finally
                                oPDFAdd = Nothing
                            End Try

                        End If

                        iLastSection = oBriefDocument.nSection
                    End If

                    iDocInSection = iDocInSection + 1
                    Try
                        Try
                            ' A missing file is skipped without a bookmark, but iDocInSection has
                            ' already been incremented. If the second of three documents is
                            ' missing, the titles are numbered 1 and 3.
                            If (System.IO.File.Exists(oBriefDocument.sPath)) Then

                                If (bPDFBookmarks) Then

                                    Dim oPDFDocumentBookmark As Aspose.Pdf.Facades.Bookmark = Nothing
                                    Try
                                        oPDFDocumentBookmark = New Aspose.Pdf.Facades.Bookmark
                                    Catch ex As Exception
                                        RaiseEvent BriefInfoError("Error creating Bookmark", ex)
                                    End Try

                                    If Not (oPDFDocumentBookmark Is Nothing) Then

                                        oPDFDocumentBookmark.Action = "GoTo"
                                        ' This is the first page the document will occupy once
                                        ' appended. With 12 pages merged so far, it starts on page
                                        ' 13.
                                        oPDFDocumentBookmark.PageNumber = oPDF.Pages.Count + 1
                                        ' The title is the in-section number, the trimmed document
                                        ' name and the date in dd MMM yyyy form in parentheses.
                                        oPDFDocumentBookmark.Title = iDocInSection.ToString & " - " & oBriefDocument.sDocument.Trim & " (" & oBriefDocument.dDocumentDate.ToString("dd MMM yyyy") & ")"

                                        oPDFBookmarks.Add(oPDFDocumentBookmark)

                                        ' Only the first document bookmark of a section sets the
                                        ' section's page, replacing the 0 placeholder.
                                        If (oPDFBookmarks.Count = 1) Then
                                            If Not (oSectionBookmark Is Nothing) Then
                                                oSectionBookmark.PageNumber = oPDFDocumentBookmark.PageNumber
                                            End If
                                        End If
                                    End If

                                End If

                                oPDFAdd = New Aspose.Pdf.Document(oBriefDocument.sPath)

                                oArrayOfPDFs.Add(oPDFAdd)

                                oPDF.Pages.Add(oPDFAdd.Pages)

                            End If
                        Catch ex As Exception
                            RaiseEvent BriefInfoError("(2) Error creating bookmark", ex)
                        End Try
                    Finally
                        oPDFAdd = Nothing
                    End Try
                Catch ex As Exception
                    RaiseEvent BriefInfoError("(3) Error creating bookmark", ex)
                End Try
                iDocCounter = iDocCounter + 1

            End While

            ' The last section never meets a following section change, so its children are
            ' attached here before all sections go under the root.
            If (bPDFBookmarks) Then

                If (Not (oSectionBookmark Is Nothing)) And (Not (oPDFBookmarks Is Nothing)) Then
                    oSectionBookmark.ChildItems = oPDFBookmarks
                End If

                If (Not (oPDFBookmark Is Nothing)) And (Not (oSectionBookmarks Is Nothing)) Then
                    oPDFBookmark.ChildItems = oSectionBookmarks
                End If

            End If

            SavingBriefLocally()

            Dim sFiles As String()
            Try
                sFiles = System.IO.Directory.GetFiles(AsposeTemp)
            Catch ex As Exception
                RaiseEvent BriefInfoError("Error listing filed to produce brief", ex)
                sFiles = New String() {}
            End Try

            ' Deletes every file in the temp folder last written more than a day ago, including
            ' earlier briefs. This runs before the new brief is saved, so the new file is never
            ' caught by it.
            For Each sCheckFile As String In sFiles
                Try
                    If System.IO.File.Exists(sCheckFile) Then
                        If System.IO.File.GetLastWriteTime(sCheckFile) < DateTime.Now.AddDays(-1) Then
                            System.IO.File.Delete(sCheckFile)
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent BriefInfoError("Error deleting old files to produce brief", ex)
                End Try
            Next

            ' Save concatenated output file
            sFilename = System.IO.Path.Combine(AsposeTemp, sBriefFilename)

            ' Saved without bookmarks first. With bookmarks on, this copy is reopened by the
            ' bookmark editor below.
            oPDF.Save(sFilename + ".pdf", Aspose.Pdf.SaveFormat.Pdf)

            Try

                For Each oDoc As Aspose.Pdf.Document In oArrayOfPDFs
                    Try
                        oDoc.Dispose()

                    Catch
                    End Try
                Next

                oArrayOfPDFs = Nothing

            Catch
            End Try

            If Not (oPDF Is Nothing) Then
                Try
                    oPDF.Dispose()
                Catch
                End Try
            End If
            oPDF = Nothing

            ' Bookmarks are applied by binding the saved file and writing a second copy ending
            ' ".pdf.pdf". The first copy is then deleted and the second takes its name.
            If (bPDFBookmarks) Then

                AddingBookmarks()

                oPDFEditor = New Aspose.Pdf.Facades.PdfBookmarkEditor

                Try
                    oPDFEditor.BindPdf(sFilename + ".pdf")
                Catch ex As Exception
                    RaiseEvent BriefInfoError("Binding PDF: " & sFilename + ".pdf", ex)
                End Try

                oPDFEditor.CreateBookmarks(oPDFBookmark)

                Try
                    oPDFEditor.Save(sFilename + ".pdf.pdf")
                Catch ex As Exception
                    RaiseEvent BriefInfoError("Saving PDF: " & sFilename + ".pdf.pdf", ex)
                End Try

                Try
                    oPDFEditor.Dispose()
                Catch
                End Try

                oPDFEditor = Nothing

                Try
                    Dim iRetry As Integer = 10
                    ' Each attempt sleeps one second before trying, so even a successful delete
                    ' takes a second. iRetry is decremented before the delete, so 10 - iRetry
                    ' reports attempts 1 to 10.
                    While iRetry > 0
                        Try
                            Thread.Sleep(1000)
                        Catch
                        End Try
                        Try
                            iRetry = iRetry - 1
                            System.IO.File.Delete(sFilename + ".pdf")
                            Exit While
                        Catch ex As Exception
                            RaiseEvent BriefInfoError("Deleting PDF: " & sFilename + ".pdf" & " - Attempt " & (10 - iRetry).ToString, ex)
                        End Try
                    End While

                    Dim sStep As String
                    Try
                        sStep = "Check File Existence After Attempt To Delete: " & sFilename & ".pdf"
                        ' If the delete failed, sFilename gains ".pdf" so that sFilename + ".pdf"
                        ' now names the bookmarked ".pdf.pdf" file. Either way, that expression
                        ' names the bookmarked version from here on.
                        If System.IO.File.Exists(sFilename + ".pdf") Then
                            sFilename = sFilename + ".pdf"
                        Else
                            ' The original was deleted, so the bookmarked version takes its name
                            sStep = "Move File from .pdf.pdf to .pdf - " & sFilename
                            File.Move(sFilename + ".pdf.pdf", sFilename + ".pdf")
                        End If
                    Catch ex As Exception
                        RaiseEvent BriefInfoError(sFilename, ex)
                    End Try

                Catch
                End Try
            Else
                NotAddingBookmarks()
            End If

            'Save in Word if required
            If bWord Then

                ' Converts whatever sFilename + ".pdf" names at this point, which is the
                ' bookmarked copy when bookmarks were requested.
                oPDF = New Aspose.Pdf.Document(sFilename + ".pdf")

                oPDF.Save(sFilename + ".docx", Aspose.Pdf.SaveFormat.DocX)

                Try
                    oPDF.Dispose()
                Catch
                End Try

                oPDF = Nothing

                Dim iRetry As Integer = 10
                While iRetry > 0
                    Try
                        Thread.Sleep(1000)
                    Catch
                    End Try
                    Try
                        iRetry = iRetry - 1
                        ' With no target folder, the docx stays in the temp folder and the loop
                        ' ends after one attempt. Any existing Brief.docx in the target is
                        ' replaced.
                        If Not String.IsNullOrEmpty(sToFolder) Then
                            If System.IO.File.Exists(System.IO.Path.Combine(sToFolder, "Brief.docx")) Then
                                System.IO.File.Delete(System.IO.Path.Combine(sToFolder, "Brief.docx"))
                            End If
                            System.IO.File.Move(sFilename + ".docx", System.IO.Path.Combine(sToFolder, "Brief.docx"))
                        End If
                        Exit While
                    Catch ex As Exception
                        RaiseEvent BriefInfoError("Error trying to move docx for Brief", ex)
                    End Try
                End While

                If (oPDF Is Nothing) = False Then
                    Try
                        oPDF.Dispose()
                    Catch
                    End Try
                End If

                oPDF = Nothing

            End If

            ' The move prefers the ".pdf.pdf" file and falls back to ".pdf". This covers both
            ' outcomes of the earlier delete and the case where no bookmarks were made. An
            ' existing Brief.pdf is deleted first.
            If bPDF Then


                Dim iRetry As Integer = 10
                ' Holds the step being attempted, so the error message names the delete or move
                ' that failed and the attempt number.
                Dim sCurrentAttemptMessage As String = String.Empty
                While iRetry > 0
                    Try
                        Thread.Sleep(1000)
                    Catch
                    End Try
                    Try
                        iRetry = iRetry - 1
                        If Not String.IsNullOrEmpty(sToFolder) Then
                            sCurrentAttemptMessage = "Deleting original " & System.IO.Path.Combine(sToFolder, "Brief.pdf")
                            If System.IO.File.Exists(System.IO.Path.Combine(sToFolder, "Brief.pdf")) Then
                                System.IO.File.Delete(System.IO.Path.Combine(sToFolder, "Brief.pdf"))
                            End If
                            sCurrentAttemptMessage = "Trying to Move to " & sToFolder
                            If System.IO.File.Exists(sFilename + ".pdf.pdf") Then
                                sCurrentAttemptMessage = "Trying to Move " & sFilename & ".pdf.pdf to " & System.IO.Path.Combine(sToFolder, "Brief.pdf")
                                File.Move(sFilename + ".pdf.pdf", System.IO.Path.Combine(sToFolder, "Brief.pdf"))
                            Else
                                If System.IO.File.Exists(sFilename + ".pdf") Then
                                    sCurrentAttemptMessage = "Trying to Move " & sFilename & ".pdf to " & System.IO.Path.Combine(sToFolder, "Brief.pdf")
                                    File.Move(sFilename + ".pdf", System.IO.Path.Combine(sToFolder, "Brief.pdf"))
                                End If
                            End If
                        End If
                        Exit While
                    Catch ex As Exception
                        RaiseEvent BriefInfoError(sCurrentAttemptMessage & " Attempt " & (10 - iRetry).ToString, ex)
                    End Try
                End While

            End If

        Catch

        Finally
            ' Runs however the steps above ended, releasing the editor and every opened PDF.
            ' Execution then continues to the Word copy and the return below.
            If Not (oPDFEditor Is Nothing) Then
                Try
                    oPDFEditor.Dispose()
                Catch
                End Try
            End If

            oPDFEditor = Nothing

            If Not (oPDFBookmarks Is Nothing) Then
                oPDFBookmarks = Nothing
            End If
            If Not (oArrayOfPDFs Is Nothing) Then
                Try

                    For Each oDoc As Aspose.Pdf.Document In oArrayOfPDFs
                        Try
                            oDoc.Dispose()

                        Catch
                        End Try
                    Next

                Catch
                End Try
            End If
            oArrayOfPDFs = Nothing
            If (oPDF Is Nothing) = False Then
                Try
                    oPDF.Dispose()
                Catch
                End Try
            End If

            oPDF = Nothing

        End Try

        ' Looks for a Word file beside the table of contents with the same base name, for example
        ' a ".docx" twin of the TOC PDF. An empty string means none was found.
        Dim sNewFilename As String = String.Empty
        Try
            sNewFilename = Path.Combine(Path.GetDirectoryName(sTOC), Path.GetFileNameWithoutExtension(sTOC) + ".docx")
            If File.Exists(sNewFilename) = False Then sNewFilename = String.Empty
        Catch ex As Exception
            RaiseEvent BriefInfoError("Error getting docx filename", ex)
            sNewFilename = String.Empty
        End Try

        ' When a folder is given, the TOC's Word twin is copied there as Brief.docx. This replaces
        ' any Brief.docx moved there by the Word conversion above.
        If Not String.IsNullOrEmpty(sToFolder) Then ' if the folder is specified, save the word doc there also
            If Not String.IsNullOrEmpty(sNewFilename) Then
                Dim sWordOut As String = System.IO.Path.Combine(sToFolder, "Brief.docx")
                Try
                    If File.Exists(sWordOut) Then
                        ' The read-only attribute is cleared first so the existing file can be
                        ' deleted before the copy.
                        File.SetAttributes(sWordOut, FileAttributes.Normal)
                        File.Delete(sWordOut)
                    End If
                    System.IO.File.Copy(sNewFilename, sWordOut)
                Catch ex As Exception
                    RaiseEvent BriefInfoError("Error copying docx filename", ex)
                End Try
            End If
            Return System.IO.Path.Combine(sToFolder, "Brief")
        Else
            If Not String.IsNullOrEmpty(sNewFilename) Then
                ' The timestamped name contains no dot, so GetFileNameWithoutExtension leaves it
                ' unchanged and the docx sits beside the temp PDF under the same base name.
                Dim sWordOut As String = Path.Combine(AsposeTemp, Path.GetFileNameWithoutExtension(sBriefFilename) + ".docx")
                Try
                    If File.Exists(sWordOut) Then
                        File.SetAttributes(sWordOut, FileAttributes.Normal)
                        File.Delete(sWordOut)
                    End If
                    System.IO.File.Copy(sNewFilename, sWordOut)
                Catch ex As Exception
                    RaiseEvent BriefInfoError("(2) Error copying docx filename", ex)
                End Try
            End If
            ' This path has no extension; the temp PDF itself lies at this path plus ".pdf".
            Return System.IO.Path.Combine(AsposeTemp, sBriefFilename)
        End If

    End Function

    ''' <summary>
    ''' Reads ListOfBriefDocuments.xml from the temp folder as plain text and passes it to
    ''' ProduceBrief64File. If the file is missing or any step fails, it returns silently without
    ''' reporting an error.
    ''' </summary>
    Public Shared Sub ProduceBrief64()
        Dim sFileXML As String = String.Empty
        Try
            sFileXML = Path.Combine(AsposeTemp, "ListOfBriefDocuments.xml")
        Catch
            Return
        End Try
        Try
            If System.IO.File.Exists(sFileXML) = False Then Return
        Catch
            Return
        End Try

        Dim sFileContent As String = String.Empty
        Try
            sFileContent = System.IO.File.ReadAllText(sFileXML)
        Catch
            Return
        End Try

        ProduceBrief64File(sFileContent)
    End Sub

#End Region

End Class
