Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Xps.Packaging
Imports System.Xml
Imports LanneVan

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Shows the XPS file at sDocument in the viewer, collects its page text and jumps the find box
    ''' to the first term in SearchText that occurs in it. If the XPS cannot be read, it converts to
    ''' PDF or to text, and the text route deletes the source file.
    ''' </summary>
    Private Sub FindInDocViewer(ByVal sDocument As String)
        oDocViewer.Visibility = Windows.Visibility.Visible

        Dim oDoc As XpsDocument = Nothing
        Dim oFixedDocSeq As FixedDocumentSequence = Nothing

        Try
            If File.Exists(sDocument) Then
                oDoc = New XpsDocument(sDocument, IO.FileAccess.Read)

                Try
                    oFixedDocSeq = oDoc.GetFixedDocumentSequence
                Catch ex As Exception
                    Try
                        Dim oPackage As IO.Packaging.Package = Nothing
                        Try
                            Dim oUri As Uri = oDoc.Uri
                            ' The XpsDocument's package is cached in PackageStore under its URI.
                            ' It is closed and removed so the file is released before it is
                            ' deleted or reopened.
                            oPackage = IO.Packaging.PackageStore.GetPackage(oUri)
                            If oPackage IsNot Nothing Then
                                oPackage.Close()
                            End If
                            IO.Packaging.PackageStore.RemovePackage(oUri)
                        Catch
                        End Try

                        oDoc = Nothing

                    Catch
                    End Try

                    Dim oRes As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(sDocument, Path.GetDirectoryName(sDocument))

                    If oRes.Response = LanneVan.Pose.ConverterResponse.ok Then
                        PreviewFile(msPreviewDocName, oRes.ConvertedFile, "PDF", "", 0)
                        Return
                    Else
                        oRes = LanneVan.Pose.ConvertToText(sDocument)

                        If oRes.Response = LanneVan.Pose.ConverterResponse.ok Then
                            Try
                                Dim sTextFile As String = Path.Combine(Path.GetDirectoryName(sDocument), Path.GetFileNameWithoutExtension(sDocument) & ".txt")

                                If File.Exists(sTextFile) Then
                                    Try
                                        ' File.Delete fails on read-only files, so the attributes
                                        ' are reset first.
                                        System.IO.File.SetAttributes(sTextFile, IO.FileAttributes.Normal)
                                        System.IO.File.Delete(sTextFile)
                                    Catch ex2 As Exception
                                    End Try
                                End If

                                System.IO.File.WriteAllText(sTextFile, oRes.Data)

                                Try

                                    System.IO.File.SetAttributes(sDocument, IO.FileAttributes.Normal)
                                    System.IO.File.Delete(sDocument)

                                Catch ex2 As Exception
                                End Try

                                oRes = LanneVan.Pose.ConvertToXPS(sTextFile, Path.GetDirectoryName(sDocument))

                                If oRes.Response = LanneVan.Pose.ConverterResponse.ok Then
                                    ' This opens the converter's output file.
                                    oDoc = New XpsDocument(oRes.ConvertedFile, IO.FileAccess.Read)
                                End If

                            Catch
                            End Try
                        End If
                    End If

                    If oDoc IsNot Nothing Then
                        Try
                            oFixedDocSeq = oDoc.GetFixedDocumentSequence
                        Catch ex2 As Exception

                        End Try
                    End If
                End Try

                If oFixedDocSeq IsNot Nothing Then
                    oDocViewer.Document = oFixedDocSeq
                End If

                Try

                    Dim oFixedReader As IXpsFixedDocumentSequenceReader = oDoc.FixedDocumentSequenceReader

                    Dim oFixedDocCount As Integer = 0
                    Dim nPageCount As Integer = oFixedDocSeq.DocumentPaginator.PageCount

                    Dim sb As StringBuilder
                    Dim sText As String

                    sText = String.Empty
                    sb = New StringBuilder

                    ' Each fixed document is read in turn, page by page.
                    Dim oXPSDoc As IXpsFixedDocumentReader = Nothing

                    For Each oXPSDoc In oFixedReader.FixedDocuments
                        oFixedDocCount = 0
                        nPageCount = oXPSDoc.FixedPages.Count


                        Do While (oFixedDocCount < nPageCount)

                            Dim oObjReader As XmlReader

                            oObjReader = oXPSDoc.FixedPages.Item(oFixedDocCount).XmlReader

                            Do While oObjReader.Read

                                If oObjReader.Name = "Glyphs" Then

                                    If oObjReader.HasAttributes Then
                                        If oObjReader.GetAttribute("UnicodeString") IsNot Nothing Then
                                            ' Text is lowered here and each term at the IndexOf check,
                                            ' so matching ignores case.
                                            sb.Append(oObjReader.GetAttribute("UnicodeString").ToLower)
                                        End If
                                    End If

                                End If
                            Loop

                            oFixedDocCount += 1
                        Loop
                    Next

                    oXPSDoc = Nothing
                    sText = sb.ToString

                    If SearchText IsNot Nothing AndAlso SearchText.Count > 0 Then
                        For n = 0 To SearchText.Count - 1

                            If sText.IndexOf(SearchText.Item(n).ToLower) > -1 Then
                                Try
                                    ' These names are parts of the default DocumentViewer
                                    ' template. With another template the lookup returns Nothing
                                    ' and the Catch skips the jump.
                                    Dim oHost = oDocViewer.Template.FindName("PART_FindToolBarHost", oDocViewer)
                                    Dim oTB As TextBox = LogicalTreeHelper.FindLogicalNode(oHost, "FindTextBox")

                                    oTB.Text = SearchText.Item(n)

                                    Dim oBTNNext As Button = LogicalTreeHelper.FindLogicalNode(oHost, "FindNextButton")

                                    oBTNNext.RaiseEvent(New Windows.RoutedEventArgs(Button.ClickEvent))
                                    ' Only the first matching term is sent to the find box.
                                    Exit For
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    End If

                Catch

                End Try
            End If

        Catch
        Finally
            If oFixedDocSeq IsNot Nothing Then
                oFixedDocSeq = Nothing
            End If

            ' The package is closed and removed on every exit so the file is not left locked.
            If oDoc IsNot Nothing Then
                Dim oPackage As IO.Packaging.Package = Nothing
                Try
                    Dim oUri As Uri = oDoc.Uri
                    oPackage = IO.Packaging.PackageStore.GetPackage(oUri)
                    If oPackage IsNot Nothing Then
                        oPackage.Close()
                    End If
                    IO.Packaging.PackageStore.RemovePackage(oUri)
                Catch
                End Try

                oDoc = Nothing

            End If
        End Try

    End Sub

    Public Shared Sub DummySub()


    End Sub

    ''' <summary>
    ''' sHexDigits must hold 16 digit strings indexed by value. Zero skips the loop and gives
    ''' 0x00000000.
    ''' </summary>
    Friend Shared Function ConvertHResultToHexString(ByVal nHResult As Integer) As String
        Dim hResult As Long = nHResult
        Dim sRtn As String = String.Empty

        If hResult < 0 Then
            ' Widening to Long sign-extends, so this clears the upper 32 bits: -2147467259 becomes
            ' 2147500037, printed 0x80004005.
            hResult = hResult Xor &HFFFFFFFF00000000
        End If

        Do While hResult > 0
            Dim modulo As Long = hResult Mod &H10

            sRtn = sHexDigits(modulo) & sRtn
            ' Removing the digit first leaves an exact multiple of 16 for the division.
            hResult -= modulo
            hResult \= &H10
        Loop

        ' Pads to 8 digits, so 255 gives 0x000000 followed by the digits for 15 and 15.
        Do While Len(sRtn) < 8
            sRtn = "0" & sRtn
        Loop
        sRtn = "0x" & sRtn

        Return sRtn

    End Function

End Class
