' Wraps System.IO.Directory calls for listing files and subdirectories and for reading or setting
' directory timestamps, so that each call runs inside an ImpersonationClass built from the target
' path. Every method follows the same sequence: it creates the impersonation object, calls
' StartImpersonation, and checks the path. It then runs one Directory call in a Try, keeping any
' exception in a local instead of letting it propagate. Next it disposes the impersonation object,
' swallowing any error from that, and only then rethrows the saved exception or returns the
' result. No state is shared between calls; each method owns its own impersonation object from
' start to end.
Imports System.IO
Imports GalvoNix
Imports System.Security.AccessControl
Imports System.Data.SqlClient
Imports GalvoNix.EvlavelAdmin

Partial Public Class NetworkSecurity

#Region "Directory Functions"

#Region "Directory Info Lists"
    ''' <summary>
    ''' Lists file paths in sPath that match searchPattern, searching only the top level. The result
    ''' is a fully filled List, so the caller can iterate it after impersonation has ended.
    ''' </summary>
    Public Shared Function DirectoryEnumerateFiles(sPath As String, searchPattern As String) As IEnumerable(Of String)
        ' Holds the first failure, whether a missing path or an error from Directory, so cleanup
        ' can run before it is thrown.
        Dim oEx As Exception = Nothing

        ' Impersonation is built and started before sPath is validated, so even the empty-path
        ' branch must dispose this object before it throws.
        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        ' A Nothing or "" path is refused here. Control leaves this method through the Throw
        ' below, after logging and cleanup.
        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    ' A failure in logging must not replace the real error, so both the logging
                    ' call and the exception setup are wrapped in empty Catch blocks.
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            ' Dispose is wrapped so that an error during cleanup cannot hide the "No path
            ' specified" exception that is about to be thrown.
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            ' oEx was set just above, so this branch ends by throwing rather than returning.
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim oRes As IEnumerable(Of String) = Nothing
        Try
            ' Directory.EnumerateFiles is lazy. Copying it into a List forces the whole directory
            ' walk to happen here, while the impersonation started above is still active, instead
            ' of later when the caller iterates after the object has been disposed.
            oRes = New List(Of String)(Directory.EnumerateFiles(sPath, searchPattern))
        Catch ex As Exception
            ' The error is kept rather than rethrown at once, so the impersonation cleanup below
            ' always runs first.
            oEx = ex
        End Try
        ' Cleanup runs on both the success path and the failure path. The Nothing check and the
        ' reset to Nothing mirror the early-exit branch.
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        ' Throw oEx rethrows the saved exception object after cleanup, so the stack trace reported
        ' to callers starts at this line. On success oRes is returned, holding zero or more paths.
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oRes
    End Function


    ''' <summary>
    ''' Same as the two-argument overload, but searchOption lets the walk include all
    ''' subdirectories. With AllDirectories the whole tree is read into memory inside the
    ''' impersonated section before returning.
    ''' </summary>
    Public Shared Function DirectoryEnumerateFiles(sPath As String, searchPattern As String, searchOption As SearchOption) As IEnumerable(Of String)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim oRes As IEnumerable(Of String) = Nothing
        Try
            ' Materialising the results here also means that an access error deep in the tree
            ' appears now and is rethrown after cleanup, rather than surfacing in the middle of
            ' the caller's loop.
            oRes = New List(Of String)(Directory.EnumerateFiles(sPath, searchPattern, searchOption))
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oRes
    End Function



    ''' <summary>
    ''' Returns the immediate subdirectory paths of sPath as an array. Directory.GetDirectories is
    ''' already eager, so no List copy is needed to finish the work before disposal.
    ''' </summary>
    Public Shared Function DirectoryGetDirectories(sPath As String) As String()
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        ' Starts as an empty array, but on success it is replaced by the Directory result and on
        ' failure the exception is thrown. So callers here receive either real results or an
        ' exception.
        Dim sDirectories As String() = New String() {}
        Try
            sDirectories = Directory.GetDirectories(sPath)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return sDirectories
    End Function

    ''' <summary>
    ''' Same flow as the single-argument overload, with searchPattern filtering the names of the
    ''' top-level subdirectories.
    ''' </summary>
    Public Shared Function DirectoryGetDirectories(sPath As String, searchPattern As String) As String()
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim sDirectories As String() = New String() {}
        Try
            sDirectories = Directory.GetDirectories(sPath, searchPattern)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return sDirectories
    End Function

    ''' <summary>
    ''' The recursive-capable overload differs from its siblings in one way: it checks
    ''' DirectoryExists before listing.
    ''' </summary>
    Public Shared Function DirectoryGetDirectories(sPath As String, searchPattern As String, searchOption As SearchOption) As String()
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim sDirectories As String() = New String() {}
        Try
            ' When DirectoryExists returns False, no Directory call is made and the empty array
            ' set above is returned, where the other overloads would throw. For example, a missing
            ' "C:\x" gives a zero-length array. DirectoryExists is called while this method's own
            ' impersonation is active.
            If DirectoryExists(sPath) Then
                sDirectories = Directory.GetDirectories(sPath, searchPattern, searchOption)
            End If
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return sDirectories
    End Function

    ''' <summary>
    ''' Lazy counterpart to DirectoryGetDirectories for the top level of sPath. It still returns a
    ''' completed List, so callers cannot observe laziness or late errors.
    ''' </summary>
    Public Shared Function DirectoryEnumerateDirectories(sPath As String) As IEnumerable(Of String)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim oRes As IEnumerable(Of String) = Nothing
        Try
            ' The List copy drains the enumerator before Dispose runs below, for the same reason
            ' as in DirectoryEnumerateFiles.
            oRes = New List(Of String)(Directory.EnumerateDirectories(sPath))
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oRes
    End Function

    ''' <summary>
    ''' Filters top-level subdirectory names by searchPattern and returns them fully collected.
    ''' </summary>
    Public Shared Function DirectoryEnumerateDirectories(sPath As String, searchPattern As String) As IEnumerable(Of String)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim oRes As IEnumerable(Of String) = Nothing
        Try
            oRes = New List(Of String)(Directory.EnumerateDirectories(sPath, searchPattern))
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oRes
    End Function

    ''' <summary>
    ''' Unlike DirectoryGetDirectories with a SearchOption, this overload does no existence check,
    ''' so a missing sPath produces an exception that is rethrown after cleanup.
    ''' </summary>
    Public Shared Function DirectoryEnumerateDirectories(sPath As String, searchPattern As String, searchOption As SearchOption) As IEnumerable(Of String)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim oRes As IEnumerable(Of String) = Nothing
        Try
            oRes = New List(Of String)(Directory.EnumerateDirectories(sPath, searchPattern, searchOption))
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return oRes
    End Function
#End Region

#Region "Directory Property Functions"

    ''' <summary>
    ''' Reads the directory's creation time in local time. The date is read while impersonating,
    ''' then returned after the impersonation object has been disposed.
    ''' </summary>
    Public Shared Function DirectoryGetCreationTime(sPath As String) As Date
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            ' Return Nothing on a Date would give the type's default value, but oEx is always set
            ' in this branch, so the throw happens first.
            Return Nothing
        End If

        Dim datDate As Date
        Try
            ' datDate stays at its default value if this call fails. That value is never returned,
            ' because oEx is thrown below.
            datDate = Directory.GetCreationTime(sPath)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return datDate
    End Function

    ''' <summary>
    ''' UTC variant of DirectoryGetCreationTime. It differs only in calling
    ''' Directory.GetCreationTimeUtc, so the returned DateTime is in UTC rather than local time.
    ''' </summary>
    Public Shared Function DirectoryGetCreationTimeUtc(sPath As String) As DateTime
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim datDate As DateTime
        Try
            datDate = Directory.GetCreationTimeUtc(sPath)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return datDate
    End Function

    ''' <summary>
    ''' Writes oDate as the directory's creation time in local time while impersonating. There is no
    ''' return value, so success is signalled only by the absence of an exception.
    ''' </summary>
    Public Shared Sub DirectorySetCreationTime(sPath As String, oDate As Date)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            ' This Sub has no result, so the early exit is a bare Return. It sits after the throw
            ' just as in the functions.
            Return
        End If

        Try
            ' Any error from the write, such as a missing directory or denied access, is saved and
            ' rethrown only after the impersonation object has been disposed.
            Directory.SetCreationTime(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' oDate is handed to Directory.SetCreationTimeUtc, which treats it as UTC. Callers passing a
    ''' local time must convert it first.
    ''' </summary>
    Public Shared Sub DirectorySetCreationTimeUtc(sPath As String, oDate As Date)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return
        End If

        Try
            Directory.SetCreationTimeUtc(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Reads the last-access time in local time, using the same impersonate, call, dispose, then
    ''' throw-or-return sequence as the creation-time readers.
    ''' </summary>
    Public Shared Function DirectoryGetLastAccessTime(sPath As String) As Date
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim datDate As Date
        Try
            ' The value is whatever the file system holds for last access at this moment. The
            ' result is returned only if no exception was saved.
            datDate = Directory.GetLastAccessTime(sPath)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return datDate
    End Function

    ''' <summary>
    ''' UTC variant of DirectoryGetLastAccessTime, using Directory.GetLastAccessTimeUtc.
    ''' </summary>
    Public Shared Function DirectoryGetLastAccessTimeUtc(sPath As String) As DateTime
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return Nothing
        End If

        Dim datDate As DateTime
        Try
            datDate = Directory.GetLastAccessTimeUtc(sPath)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            Throw oEx
        End If
        Return datDate
    End Function

    ''' <summary>
    ''' Sets the last-access time using local time while impersonating. It follows the same
    ''' error-capture and disposal order as DirectorySetCreationTime.
    ''' </summary>
    Public Shared Sub DirectorySetLastAccessTime(sPath As String, oDate As Date)
        Dim oEx As Exception = Nothing

        Dim oImpersonationClass As ImpersonationClass
        oImpersonationClass = New ImpersonationClass(sPath)
        oImpersonationClass.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try
            If oImpersonationClass IsNot Nothing Then
                Try
                    oImpersonationClass.Dispose()
                Catch
                End Try
                oImpersonationClass = Nothing
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
            Return
        End If

        Try
            ' Failures are kept in oEx so that the Dispose below always runs before the caller
            ' sees the error.
            Directory.SetLastAccessTime(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try
        If oImpersonationClass IsNot Nothing Then
            Try
                oImpersonationClass.Dispose()
            Catch
            End Try
            oImpersonationClass = Nothing
        End If
        If oEx IsNot Nothing Then
            ' Reaching End Sub without throwing means Directory.SetLastAccessTime completed under
            ' impersonation.
            Throw oEx
        End If
    End Sub
#End Region

#End Region

End Class
