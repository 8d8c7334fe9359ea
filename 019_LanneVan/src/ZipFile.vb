' Keeps one zip archive open in memory for the object's lifetime so callers can list, look up,
' extract, replace and add entries by path, then write the result with Save. The constructor
' either opens an existing file or creates an empty archive and saves it straight away. Every
' other member first checks the archive field, and when it is Nothing it quietly does nothing or
' returns a default. Entry names are matched with forward slashes, so callers may pass backslash
' paths, which are converted before comparison. Updates change only the in-memory archive until
' Save is called, and Dispose releases it.
Option Strict Off
Option Explicit On

Imports Aspose.Zip
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.ObjectModel

''' <summary>
''' Wraps one Aspose archive. Every member but Save catches and swallows errors, so callers must
''' check IsValid or the results.
''' </summary>
Public Class ZipFile
	Implements IDisposable

    ''' <summary>
    ''' Nothing whenever opening or creating failed, or after Dispose. IsValid reports exactly this,
    ''' and each member tests it before touching the archive.
    ''' </summary>
    Private moZipFile As Archive = Nothing


    Public Sub New(ByVal fileName As String)
        ' The licence call is made before any archive object is built.
        Pose.GetZipLicence()

        Try
            'Open existing file or create it
            If Not System.IO.File.Exists(fileName) Then
                Try
                    ' The Nothing cast picks the settings overload of the constructor. The empty
                    ' archive is saved at once, so the file exists on disk from then on.
                    moZipFile = New Aspose.Zip.Archive(CType(Nothing, Aspose.Zip.Saving.ArchiveEntrySettings))
                    moZipFile.Save(fileName)
                Catch ex As Exception
                    If (moZipFile IsNot Nothing) Then
                        Try
                            moZipFile.Dispose()
                        Catch ex2 As Exception
                        End Try
                        moZipFile = Nothing
                    End If

                    ' On failure the field stays Nothing and the object is left invalid instead of
                    ' throwing.
                    Return
                End Try
            Else
                moZipFile = New Aspose.Zip.Archive(fileName)
            End If

        Catch ex As Exception
            If (moZipFile IsNot Nothing) Then
                Try
                    moZipFile.Dispose()
                Catch ex2 As Exception
                End Try
                moZipFile = Nothing
            End If
        End Try
    End Sub

    Public Function ContainsEntry(ByVal name As String) As Boolean
        'Returns True is name exists in ZIP file
        If (moZipFile Is Nothing) Then Return False

        ' Archive entry names use forward slashes, so "dir\a.txt" is looked up as "dir/a.txt".
        ' Only the full name matches, not a folder prefix.
        name = name.Replace("\", "/")

        Try
            For Each ent In moZipFile.Entries
                If ent.Name = name Then Return True
            Next
        Catch
        End Try

        Return False
    End Function

    Public ReadOnly Property Items As ReadOnlyCollection(Of ArchiveEntry)
        Get
            ' Returns Nothing, not an empty collection, when the archive is invalid or reading the
            ' entries fails.
            If (moZipFile Is Nothing) Then Return Nothing

            Try
                Return moZipFile.Entries
            Catch
            End Try

            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(ix As Int32) As ArchiveEntry
        Get
            If (moZipFile Is Nothing) Then Return Nothing

            ' An out-of-range index raises inside the Try and comes back as Nothing.
            Try
                Return moZipFile.Entries(ix)
            Catch
            End Try

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Count As Int32
        Get
            If (moZipFile Is Nothing) Then Return 0

            Try
                Return moZipFile.Entries.Count
            Catch
            End Try

            Return 0
        End Get
    End Property

    Public Sub ExtractAll(path As String)
        If (moZipFile IsNot Nothing) Then
            Try
                ' Failures, including a partly finished extraction, are swallowed, so callers
                ' cannot tell success from failure here.
                moZipFile.ExtractToDirectory(path)
            Catch
            End Try
        End If
    End Sub

    Public Sub ExtractSelectedEntry(ByVal sFileName As String, ByVal sToFolder As String)
        'Extracts 1 selected file from the zip to selected folder
        Dim sSearch As String = sFileName.Replace("\", "/")
        ' The target path keeps the caller's backslash folders: for example, "C:\out" with
        ' "img\a.png" gives "C:\out\img\a.png".
        Dim sFileWithFolders As String = Path.Combine(sToFolder, sFileName)
        Dim sFile As String
        Dim asParts As String()
        Dim ix As Integer

        If (moZipFile Is Nothing) Then Return

        Try
            Try
                ' An existing target is made writable and removed first, so a read-only copy does
                ' not block extraction.
                If File.Exists(sFileWithFolders) Then
                    System.IO.File.SetAttributes(sFileWithFolders, FileAttributes.Normal)
                    File.Delete(sFileWithFolders)
                End If
            Catch
            End Try

            Try
                If Not Directory.Exists(sToFolder) Then
                    Try
                        Directory.CreateDirectory(sToFolder)
                    Catch
                    End Try
                End If
            Catch
                Exit Sub
            End Try

            ' Every part but the last is a folder, so "img\sub\a.png" creates img and img\sub
            ' under sToFolder. A name with no backslash creates nothing here.
            asParts = sFileName.Split("\"c)
            For ix = 0 To asParts.Length - 2
                sToFolder = Path.Combine(sToFolder, asParts(ix))
                Try
                    If Not Directory.Exists(sToFolder) Then
                        Try
                            Directory.CreateDirectory(sToFolder)
                        Catch
                        End Try
                    End If
                Catch
                    Exit Sub
                End Try

            Next

            ' Matching is on the full slash-converted name, and the loop does not stop at the
            ' first hit.
            For Each ent In moZipFile.Entries
                sFile = ent.Name
                If sFile = sSearch Then
                    ent.Extract(sFileWithFolders)
                End If
            Next
        Catch
        End Try

    End Sub

    Public Sub ExtractSelectedEntries(ByVal sFileName As String, ByVal sToFolder As String)
        'Extracts selected files from the zip to selected folder
        'If the file name contains '*' then the function handles it  as wild card

        Dim sSearch As String = sFileName.Replace("\", "/")
        Dim sFileWithFolders As String = Path.Combine(sToFolder, sFileName)
        Dim sFile As String
        Dim asParts As String()
        Dim ix As Integer

        If (moZipFile Is Nothing) Then Return

        Try
            Try
                If Not Directory.Exists(sToFolder) Then
                    Try
                        Directory.CreateDirectory(sToFolder)
                    Catch
                    End Try
                End If
            Catch
                Exit Sub
            End Try

            asParts = sFileName.Split("\"c)
            For ix = 0 To asParts.Length - 2
                sToFolder = Path.Combine(sToFolder, asParts(ix))
                Try
                    If Not Directory.Exists(sToFolder) Then
                        Try
                            Directory.CreateDirectory(sToFolder)
                        Catch
                        End Try
                    End If
                Catch
                    Exit Sub
                End Try
            Next

            For Each ent In moZipFile.Entries
                ' Like treats * as any run of characters, including "/", and ? as any single
                ' character.
                If ent.Name Like sSearch Then
                    ' Only the entry's file name is kept, so matches are flattened into the
                    ' pattern's folder: "img\*.png" under "C:\out" sends entry "img/x/b.png" to
                    ' "C:\out\img\b.png".
                    sFile = ent.Name.Replace("/", "\")
                    sFile = Path.GetFileName(sFile)
                    sFile = Path.Combine(Path.GetDirectoryName(sFileWithFolders), sFile)
                    ent.Extract(sFile)
                End If
            Next
        Catch
        End Try

    End Sub

 
    Public ReadOnly Property IsValid As Boolean
        Get
            If (moZipFile Is Nothing) Then Return False

            Return True
        End Get
    End Property

    Public Sub UpdateFile(ByVal sTempFolder As String, ByVal sFile As String)
        Dim sSearch As String
        Dim sTFile As String

        If (moZipFile Is Nothing) Then Return

        sTFile = Path.Combine(sTempFolder, sFile)

        If File.Exists(sTFile) Then
            sSearch = sFile.Replace("\", "/")

            'File exists in temp folder, update it
            Try

                'Delete existing file in the zip 
                Dim entryIndex = moZipFile.Entries.Count
                ' Walks from the last entry down and deletes only the first match it meets, which
                ' is the last entry with that name. It then stops, so the shrunken collection is
                ' not indexed again.
                While (entryIndex > 0)
                    entryIndex -= 1

                    Dim entry = moZipFile.Entries(entryIndex)
                    If entry.Name = sSearch Then
                        moZipFile.DeleteEntry(entry)
                        Exit While
                    End If
                End While
            Catch
            End Try

            ' The new entry reads from the temp file on disk, and it is added even if the delete
            ' above failed.
            Try
                'Add new ZIP entry
                moZipFile.CreateEntry(sSearch, sTFile)
            Catch
            End Try
        End If
    End Sub

    Public Sub UpdateFile(ByVal sTempFolder As String, ByVal sFolder As String, ByVal sFile As String)
        'Updates or adds file in the ZIP, takes files from the temp folder
        'sFile can be also file with full path, containing sTempFolder and sFolder
        'Then this function will use file name without the paths

        Dim sSearch As String
        Dim sTFile As String

        If (moZipFile Is Nothing) Then Return

        'Check for possible invalid file name
        If File.Exists(sFile) Then
            ' A full path under the temp folder is reduced to a relative one, skipping the
            ' separator after each prefix: with temp "C:\t" and folder "data", the file
            ' "C:\t\data\a.xml" becomes "a.xml".
            If sFile.IndexOf(sTempFolder) = 0 Then
                sFile = sFile.Substring(sTempFolder.Length + 1)
                If Not String.IsNullOrEmpty(sFolder) Then
                    'See is there ! folder as first portion
                    If sFile.IndexOf(sFolder) = 0 Then
                        sFile = sFile.Substring(sFolder.Length + 1)
                    End If
                End If
            End If
        End If


        If String.IsNullOrEmpty(sFolder) Then
            sTFile = Path.Combine(sTempFolder, sFile)
        Else
            sTFile = Path.Combine(sTempFolder, sFolder, sFile)
        End If

        If File.Exists(sTFile) Then
            sSearch = sFile.Replace("\", "/")
            If Not String.IsNullOrEmpty(sFolder) Then
                ' Continuing that example, the content is read from "C:\t\data\a.xml" and the
                ' entry is named "data/a.xml".
                sSearch = sFolder & "/" & sSearch
            End If

            'File exists in temp folder, update it
            Try
                'If folder exists, delete existing file in the zip 
                Dim entryIndex = moZipFile.Entries.Count
                ' Same backward search-and-delete as the two-argument overload, keyed on the
                ' folder-prefixed name.
                While (entryIndex > 0)
                    entryIndex -= 1

                    Dim entry = moZipFile.Entries(entryIndex)
                    If entry.Name = sSearch Then
                        moZipFile.DeleteEntry(entry)
                        Exit While
                    End If
                End While
            Catch
            End Try

            Try
                'Add new ZIP entry
                moZipFile.CreateEntry(sSearch, sTFile)
            Catch
            End Try
        End If
    End Sub

    Public Sub UpdateEntry(ByVal sEntryName As String, ByVal bEntryBytes As Byte())
        If (moZipFile Is Nothing) Then Return

        ' Replaces or adds an entry from bytes instead of a file. The name is converted to
        ' slashes, like in the other lookups.
        sEntryName = sEntryName.Replace("\", "/")
        Try
            'Delete existing file in the zip 
            Dim entryIndex = moZipFile.Entries.Count
            While (entryIndex > 0)
                entryIndex -= 1

                Dim entry = moZipFile.Entries(entryIndex)
                If entry.Name = sEntryName Then
                    moZipFile.DeleteEntry(entry)
                    Exit While
                End If
            End While
        Catch
        End Try

        Try
            'Add new ZIP entry
            Dim mem As New IO.MemoryStream(bEntryBytes)
            ' The MemoryStream wraps the caller's byte array directly and is handed to the archive
            ' without being disposed here.
            moZipFile.CreateEntry(sEntryName, mem)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' When the archive is invalid, this returns without writing anything and without an error.
    ''' </summary>
    Public Sub Save(ByVal sDestination As String)
        'Save zip as file
        If (moZipFile Is Nothing) Then Return

        ' A failed save is passed on, so the caller can tell that nothing was written.
        moZipFile.Save(sDestination)

    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' After the first call the flag stops repeated disposal. The field is cleared, so IsValid
        ' turns False and the other members fall back to their defaults.
        If Not Me.disposedValue Then
            If disposing Then
                If (moZipFile IsNot Nothing) Then
                    Try
                        moZipFile.Dispose()
                    Catch
                    End Try
                    moZipFile = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
