' Gives the add-in module shared helpers for two jobs: reducing a document's text to a hash, and
' keeping file copies under LocalApplicationData\Evlavel. GetHash works on a copy in the temp
' folder. It reads the copy's XML parts for .docx and .xlsx, and gets text from
' GarlaZo.NetworkSecurity.FileText for the other extensions except .pptx. It encodes that string
' as UTF-16 and hashes it with the default HashAlgorithm. Errors show as numbered PINO message
' boxes and end in an empty array. The backup helpers come in pairs: CreateRecoveryBackup adds
' time-stamped copies that ClearBackupRecovery removes, and CreateAutoSaveBackup keeps one copy
' per file name that ClearAutoSaveBackup deletes.
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports System.IO

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule


    ''' <summary>
    ''' Returns the hash of the text of the document at sPath, or an empty array when copying,
    ''' extracting or hashing fails. The document itself is only read, and all the work happens on a
    ''' temp copy.
    ''' </summary>
    Private Shared Function GetHash(ByVal sPath As String) As Byte()
        ' bytReturn stays empty until ComputeHash succeeds, so every early Return and every
        ' swallowed error yields a zero-length array.
        Dim bytReturn() As Byte = New Byte() {}
        Dim bytContents() As Byte = New Byte() {}
        Dim ha As System.Security.Cryptography.HashAlgorithm = Nothing

        Try
            ' The temp copy has a fixed name plus the document's extension, so every call reuses
            ' one path in the temp folder, and that extension drives the Select Case below.
            Dim sTempFile As String = Path.Combine(System.IO.Path.GetTempPath(), "aswd" & Path.GetExtension(sPath))

            'Delete the temp copy if it exists
            Try
                If System.IO.File.Exists(sTempFile) Then
                    ' Attributes are cleared first so a read-only leftover can still be deleted,
                    ' since File.Delete refuses read-only files.
                    System.IO.File.SetAttributes(sTempFile, FileAttributes.Normal)
                    System.IO.File.Delete(sTempFile)
                End If
            Catch ex As Exception
                MsgBox("PINO 001 - Error deleting earlier copy: " & ex.Message)
            End Try

            'Create a copy of the document we'll work with
            Try
                Try
                    ' If the leftover could not be removed, this test fails and the whole block is
                    ' skipped, so the empty array is returned.
                    If Not System.IO.File.Exists(sTempFile) Then
                        System.IO.File.Copy(sPath, sTempFile)

                        'Get the document's content as a var

                        Try
                            ' Each branch replaces sTempFile, the copy's path, with the text to
                            ' hash, and deletes the copy once it has been read.
                            Select Case Path.GetExtension(sTempFile).ToLower()
                                Case ".docx"
                                    Dim zf As LanneVan.ZipFile = Nothing
                                    Try
                                        zf = New LanneVan.ZipFile(sTempFile)

                                        ' The entry lands under the copy's folder in a word
                                        ' subfolder, which is where it is read from and deleted
                                        ' from below.
                                        zf.ExtractSelectedEntry("word\document.xml", Path.GetDirectoryName(sTempFile))

                                        Dim sTempCopy As String = sTempFile

                                        ' From here sTempFile holds the extracted XML text, not a
                                        ' path, and sTempCopy keeps the copy's path for cleanup.
                                        ' Every later step is wrapped, so the Catch below only
                                        ' runs while sTempFile is still the path, and the fallback
                                        ' then reads the copy itself.
                                        sTempFile = System.IO.File.ReadAllText(Path.Combine(Path.GetDirectoryName(sTempCopy), "word", "document.xml"))

                                        Try
                                            ' The zip is disposed before the files are deleted so
                                            ' any handle it holds on the copy is released first.
                                            zf.Dispose()
                                        Catch

                                        End Try

                                        zf = Nothing

                                        Try
                                            System.IO.File.Delete(Path.Combine(Path.GetDirectoryName(sTempCopy), "word", "document.xml"))
                                        Catch

                                        End Try

                                        Try
                                            ' Directory.Delete without recursion succeeds only on
                                            ' an empty folder, which is why document.xml is
                                            ' removed just above; a failure here is ignored.
                                            Directory.Delete(Path.Combine(Path.GetDirectoryName(sTempCopy), "word"))
                                        Catch

                                        End Try

                                        Try
                                            System.IO.File.Delete(sTempCopy)

                                        Catch

                                        End Try
                                    Catch
                                        'Supplemental code in case worldwide addin didn't utilise 'ECMA" file

                                        Try
                                            ' sTempFile is still the copy's path here, so it is
                                            ' saved in sTempFileD for deletion after FileText
                                            ' replaces sTempFile with the text.
                                            Dim sTempFileD As String = sTempFile

                                            sTempFile = GarlaZo.NetworkSecurity.FileText(sTempFile)
                                            Try
                                                System.IO.File.Delete(sTempFileD)
                                            Catch ex As Exception

                                            End Try
                                        Catch
                                            ' If the fallback fails too, the empty array is
                                            ' returned, and the Finally below still disposes zf
                                            ' before the method exits.
                                            Return bytReturn
                                        End Try
                                    Finally
                                        ' zf is Nothing once the normal path has disposed it, so
                                        ' this only acts when an exception left it open.
                                        If Not (zf Is Nothing) Then
                                            Try
                                                zf.Dispose()

                                            Catch
                                            End Try
                                        End If
                                        zf = Nothing
                                    End Try


                                Case ".xlsx"
                                    Dim zf As LanneVan.ZipFile = Nothing
                                    Try
                                        zf = New LanneVan.ZipFile(sTempFile)

                                        ' The wildcard extracts every worksheet part, and shared
                                        ' strings come separately because worksheet cells can
                                        ' refer to that table by index instead of holding the
                                        ' text.
                                        zf.ExtractSelectedEntries("xl\worksheets\sheet*.xml", Path.GetDirectoryName(sTempFile))

                                        zf.ExtractSelectedEntry("xl\sharedStrings.xml", Path.GetDirectoryName(sTempFile))


                                        Dim sTempCopy As String = sTempFile
                                        ' Starts as an empty array so that, if the folder listing
                                        ' fails, the loop simply does nothing.
                                        Dim sTempIns() As String = New String() {}
                                        Try
                                            sTempIns = Directory.GetFiles(Path.Combine(Path.GetDirectoryName(sTempCopy), "xl", "worksheets"))
                                        Catch
                                        End Try

                                        ' From here sTempFile accumulates text: every worksheet's
                                        ' XML first, with sharedStrings.xml appended after them.
                                        sTempFile = String.Empty

                                        ' A sheet that cannot be read adds nothing but is still
                                        ' deleted, so the hash then covers only the readable
                                        ' parts.
                                        For Each temppage As String In sTempIns
                                            Try
                                                sTempFile = sTempFile & System.IO.File.ReadAllText(temppage)
                                            Catch

                                            End Try
                                            Try
                                                System.IO.File.Delete(temppage)
                                            Catch ex As Exception

                                            End Try
                                        Next

                                        sTempIns = New String() {}
                                        Try
                                            ' The search returns zero or one path, so the loop
                                            ' below appends sharedStrings.xml at most once.
                                            sTempIns = Directory.GetFiles(Path.Combine(Path.GetDirectoryName(sTempCopy), "xl"), "sharedStrings.xml", IO.SearchOption.TopDirectoryOnly)
                                        Catch
                                        End Try

                                        For Each temppage As String In sTempIns
                                            Try
                                                sTempFile = sTempFile & System.IO.File.ReadAllText(temppage)
                                            Catch

                                            End Try
                                            Try
                                                System.IO.File.Delete(temppage)
                                            Catch ex As Exception

                                            End Try
                                        Next

                                        Try
                                            zf.Dispose()
                                        Catch

                                        End Try

                                        zf = Nothing
                                        Try
                                            ' worksheets is removed before xl because neither
                                            ' delete is recursive and xl must be empty first.
                                            Directory.Delete(Path.Combine(Path.GetDirectoryName(sTempCopy), "xl", "worksheets"))
                                        Catch
                                        End Try
                                        Try
                                            Directory.Delete(Path.Combine(Path.GetDirectoryName(sTempCopy), "xl"))
                                        Catch

                                        End Try
                                        Try
                                            System.IO.File.Delete(sTempCopy)

                                        Catch

                                        End Try
                                    Catch
                                        'Supplemental code in case worldwide addin didn't utilise 'ECMA" file

                                        Try
                                            Dim sTempFileD As String = sTempFile

                                            sTempFile = GarlaZo.NetworkSecurity.FileText(sTempFile)
                                            Try
                                                System.IO.File.Delete(sTempFileD)
                                            Catch ex As Exception

                                            End Try
                                        Catch
                                            Return bytReturn
                                        End Try
                                    Finally
                                        If Not (zf Is Nothing) Then
                                            Try
                                                zf.Dispose()

                                            Catch
                                            End Try
                                        End If
                                        zf = Nothing
                                    End Try

                                ' A .pptx copy is left as it is: sTempFile still holds its path,
                                ' and that string is what gets encoded and hashed below.
                                Case ".pptx"

                                Case Else

                                    Dim sTempFileD As String = sTempFile

                                    ' FileText gets the copy's path; if it throws, the delete is
                                    ' skipped and the error is reported as PINO 002.
                                    sTempFile = GarlaZo.NetworkSecurity.FileText(sTempFile)

                                    Try

                                        System.IO.File.Delete(sTempFileD)
                                    Catch
                                    End Try

                            End Select

                        Catch ex As Exception
                            MsgBox("PINO 002 - Error getting Document Text: " & ex.Message)
                            Return bytReturn
                        End Try

                        'Change the document's content into bytes
                        Try
                            ' UTF-16 little-endian gives two bytes per character, so the text "ab"
                            ' becomes 4 bytes, and the same text always gives the same bytes and
                            ' hash.
                            bytContents = System.Text.UnicodeEncoding.Unicode.GetBytes(sTempFile)

                        Catch ex As Exception
                            MsgBox("PINO 005 - Error getting Unicode Bytes: " & ex.Message)
                        End Try

                        'Create new hash object.  A default hash object is a SHA1CryptoServiceProvider object.  Some questions have been raised about this hash object
                        'See http://stackoverflow.com/questions/22307658/why-does-sha1managed-not-appear-fips-compliant
                        Try
                            ' If creation fails, ha stays Nothing and ComputeHash below throws,
                            ' which is reported as PINO 007 and leaves bytReturn empty.
                            ha = System.Security.Cryptography.HashAlgorithm.Create()

                        Catch ex As Exception
                            MsgBox("PINO 006 - Error creating Hash Algorithm: " & ex.Message)
                        End Try

                        Try

                            bytReturn = ha.ComputeHash(bytContents)
                        Catch ex As Exception
                            MsgBox("PINO 007 - Error Computing Hash: " & ex.Message)
                        End Try
                    End If

                Catch ex As Exception
                    MsgBox("PINO 008 - Unexpected Error: " & ex.Message)
                End Try

            Finally

                ' The Finally also runs on the early Returns, so the algorithm is disposed
                ' whenever it was created.
                If ha IsNot Nothing Then
                    Try
                        ha.Dispose()
                    Catch ex As Exception
                        MsgBox("PINO 009 - Unexpected Error Disposing Hash Algorithm: " & ex.Message)
                    End Try
                End If

                ha = Nothing
            End Try

        Catch
        End Try

        ' Reached on every path that did not return early, including after the outer Catch
        ' swallowed an error.
        Return bytReturn
    End Function

#Region "RecoveryBackup"
    ''' <summary>
    ''' Copies the document into LocalApplicationData\Evlavel\RecoveryBackup under a time-stamped
    ''' name. Returns the copy's full path, or an empty string on any failure.
    ''' </summary>
    Private Shared Function CreateRecoveryBackup(ByVal sPath As String) As String
        Dim sLocal As String = String.Empty
        Dim sBackup As String = String.Empty

        Try
            sLocal = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            sLocal = System.IO.Path.Combine(sLocal, "Evlavel")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            sLocal = System.IO.Path.Combine(sLocal, "RecoveryBackup")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            ' Existence is checked again after creating, so a folder that is still missing ends
            ' the call with an empty string.
            If Not (System.IO.Directory.Exists(sLocal)) Then
                Return String.Empty
            End If

        Catch
            Return String.Empty
        End Try

        Try
            ' The name is the base name, a 14-digit stamp from year to second, then the extension:
            ' for Report.docx that is Report, 14 digits, .docx, the shape ClearBackupRecovery
            ' matches.
            sBackup = System.IO.Path.Combine(sLocal, System.IO.Path.GetFileNameWithoutExtension(sPath) &
                DateTime.Now.ToString("yyyyMMddHHmmss") & System.IO.Path.GetExtension(sPath))
        Catch
            Return String.Empty
        End Try

        Try
            ' No overwrite, so a second backup of the same name within the same second makes Copy
            ' throw and returns the empty string.
            System.IO.File.Copy(sPath, sBackup)
        Catch
            Return String.Empty
        End Try

        Return sBackup
    End Function

    ''' <summary>
    ''' Copies the document into LocalApplicationData\Evlavel\AutoSaveBackup, replacing any earlier
    ''' copy of the same name. Returns its path, or an empty string on any failure.
    ''' </summary>
    Private Shared Function CreateAutoSaveBackup(ByVal sPath As String) As String
        Dim sLocal As String = String.Empty
        Dim sBackup As String = String.Empty

        Try
            sLocal = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            sLocal = System.IO.Path.Combine(sLocal, "Evlavel")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            sLocal = System.IO.Path.Combine(sLocal, "AutoSaveBackup")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            If Not (System.IO.Directory.Exists(sLocal)) Then
                Return String.Empty
            End If

        Catch
            Return String.Empty
        End Try

        Try
            ' Only the file name is kept, so documents with the same name in different folders
            ' share one backup, and each call replaces it.
            sBackup = System.IO.Path.Combine(sLocal, System.IO.Path.GetFileNameWithoutExtension(sPath) & System.IO.Path.GetExtension(sPath))
        Catch
            Return String.Empty
        End Try

        Try
            ' Overwrite is on, so a later save replaces the earlier copy instead of failing.
            System.IO.File.Copy(sPath, sBackup, True)
        Catch
            Return String.Empty
        End Try

        Return sBackup
    End Function
    ''' <summary>
    ''' Deletes the copy that CreateAutoSaveBackup made for this file name, building the path the
    ''' same way. It creates the folders if they are missing and swallows every failure.
    ''' </summary>
    Private Shared Sub ClearAutoSaveBackup(ByVal sPath As String)
        Dim sLocal As String = String.Empty
        Dim sBackup As String = String.Empty

        Try
            sLocal = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            sLocal = System.IO.Path.Combine(sLocal, "Evlavel")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            sLocal = System.IO.Path.Combine(sLocal, "AutoSaveBackup")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            If Not (System.IO.Directory.Exists(sLocal)) Then
                Exit Sub
            End If

        Catch
            Exit Sub
        End Try

        Try
            sBackup = System.IO.Path.Combine(sLocal, System.IO.Path.GetFileNameWithoutExtension(sPath) & System.IO.Path.GetExtension(sPath))
        Catch
            Exit Sub
        End Try

        Try
            If System.IO.File.Exists(sBackup) Then
                Try
                    ' Attributes are reset so a read-only copy can still be deleted.
                    System.IO.File.SetAttributes(sBackup, FileAttributes.Normal)
                Catch
                End Try
                Try
                    System.IO.File.Delete(sBackup)
                Catch

                End Try
            End If

        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Removes the time-stamped copies of this document that CreateRecoveryBackup made, leaving
    ''' copies whose names do not fit that shape.
    ''' </summary>
    Private Shared Sub ClearBackupRecovery(ByVal sPath As String)
        Dim sLocal As String = String.Empty
        Dim sDeleteFiles As String() = New String() {}

        Try
            sLocal = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            sLocal = System.IO.Path.Combine(sLocal, "Evlavel")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            sLocal = System.IO.Path.Combine(sLocal, "RecoveryBackup")
            If Not (System.IO.Directory.Exists(sLocal)) Then
                System.IO.Directory.CreateDirectory(sLocal)
            End If
            If Not (System.IO.Directory.Exists(sLocal)) Then
                Exit Sub
            End If

        Catch
            Exit Sub
        End Try

        Try
            ' For Report.docx the pattern is Report*.docx, which can also list names like
            ' Report-old.docx. The length test below keeps only base names of 6 + 14 = 20
            ' characters.
            sDeleteFiles = System.IO.Directory.GetFiles(sLocal, System.IO.Path.GetFileNameWithoutExtension(sPath) & "*" & System.IO.Path.GetExtension(sPath))
        Catch
            Exit Sub
        End Try

        Try
            For Each sFileToDelete As String In sDeleteFiles
                ' The check skips files removed since the listing was taken, and names whose
                ' length is not the base name plus the 14-digit stamp or whose extension differs,
                ' which belong to other documents.
                If System.IO.File.Exists(sFileToDelete) AndAlso System.IO.Path.GetFileNameWithoutExtension(sFileToDelete).Length = System.IO.Path.GetFileNameWithoutExtension(sPath).Length + 14 AndAlso String.Equals(System.IO.Path.GetExtension(sFileToDelete), System.IO.Path.GetExtension(sPath), StringComparison.OrdinalIgnoreCase) Then
                    Try
                        System.IO.File.SetAttributes(sFileToDelete, FileAttributes.Normal)
                    Catch
                    End Try
                    Try
                        System.IO.File.Delete(sFileToDelete)
                    Catch

                    End Try
                End If
            Next
        Catch

        End Try

    End Sub

#End Region

End Class
