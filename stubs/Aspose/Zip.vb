' Stands in for Aspose.Zip (Archive, ArchiveEntry, ArchiveEntrySettings): zip archives read and written with System.IO.Compression.
Imports System.IO.Compression

Namespace Aspose.Zip

    ''' <summary>A zip archive held in memory: entries are read when it opens and written by Save.</summary>
    Public Class Archive
        Implements IDisposable

        Private ReadOnly mEntries As New List(Of ArchiveEntry)

        ''' <summary>
        ''' newEntrySettings is ignored in this stub. In Aspose.Zip it carries the compression and
        ''' encryption settings for the entries, while Save here writes every entry with Deflate at
        ''' the optimal level and no encryption.
        ''' </summary>
        Public Sub New(Optional newEntrySettings As Saving.ArchiveEntrySettings = Nothing)
        End Sub

        ''' <summary>
        ''' loadOptions is ignored in this stub, so no decryption password can be given. Aspose.Zip
        ''' takes its archive load options here, for example to open encrypted entries.
        ''' </summary>
        Public Sub New(path As String, Optional loadOptions As Object = Nothing)
            Using z As ZipArchive = System.IO.Compression.ZipFile.OpenRead(path)
                For Each e As ZipArchiveEntry In z.Entries
                    Using s As IO.Stream = e.Open, m As New IO.MemoryStream
                        s.CopyTo(m)
                        mEntries.Add(New ArchiveEntry(e.FullName, m.ToArray, e.LastWriteTime.DateTime))
                    End Using
                Next
            End Using
        End Sub

        Public ReadOnly Property Entries As ObjectModel.ReadOnlyCollection(Of ArchiveEntry)
            Get
                Return mEntries.AsReadOnly
            End Get
        End Property

        Public Function CreateEntry(name As String, path As String) As ArchiveEntry
            Dim e As New ArchiveEntry(name, IO.File.ReadAllBytes(path), IO.File.GetLastWriteTime(path))
            mEntries.Add(e)
            Return e
        End Function

        Public Function CreateEntry(name As String, source As IO.Stream) As ArchiveEntry
            Using m As New IO.MemoryStream
                If source.CanSeek Then source.Position = 0
                source.CopyTo(m)
                Dim e As New ArchiveEntry(name, m.ToArray, DateTime.Now)
                mEntries.Add(e)
                Return e
            End Using
        End Function

        Public Sub DeleteEntry(entry As ArchiveEntry)
            mEntries.Remove(entry)
        End Sub

        Public Sub ExtractToDirectory(destinationDirectory As String)
            For Each e As ArchiveEntry In mEntries
                If e.Name.EndsWith("/") Then Continue For
                e.Extract(IO.Path.Combine(destinationDirectory, e.Name.Replace("/"c, IO.Path.DirectorySeparatorChar)))
            Next
        End Sub

        Public Sub Save(destinationFileName As String)
            Using f As IO.FileStream = IO.File.Create(destinationFileName)
                Save(f)
            End Using
        End Sub

        Public Sub Save(output As IO.Stream)
            Using z As New ZipArchive(output, ZipArchiveMode.Create, True)
                For Each e As ArchiveEntry In mEntries
                    Dim ze As ZipArchiveEntry = z.CreateEntry(e.Name, CompressionLevel.Optimal)
                    ze.LastWriteTime = e.ModificationTime
                    Using s As IO.Stream = ze.Open
                        s.Write(e.Data, 0, e.Data.Length)
                    End Using
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mEntries.Clear()
        End Sub
    End Class

    Public Class ArchiveEntry
        Friend ReadOnly Data As Byte()
        Public ReadOnly Property Name As String
        Public ReadOnly Property ModificationTime As DateTime
        Friend Sub New(name As String, data As Byte(), time As DateTime)
            _Name = name
            Me.Data = data
            _ModificationTime = If(time.Year < 1980, New DateTime(1980, 1, 1), time)
        End Sub
        Public Function Extract(path As String) As IO.FileInfo
            Dim sDir As String = IO.Path.GetDirectoryName(path)
            If Not String.IsNullOrEmpty(sDir) Then IO.Directory.CreateDirectory(sDir)
            IO.File.WriteAllBytes(path, Data)
            Return New IO.FileInfo(path)
        End Function
        Public Sub Extract(destination As IO.Stream)
            destination.Write(Data, 0, Data.Length)
        End Sub
    End Class

End Namespace

Namespace Aspose.Zip.Saving
    Public Class ArchiveEntrySettings
    End Class
End Namespace
