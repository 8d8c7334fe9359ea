Imports System.IO
Imports System.Threading
Imports GarlaZo

''' <summary>
''' File checks and copies for the preview that give up after Timeout milliseconds, so a slow or
''' unreachable share cannot hold the preview up.
''' </summary>
Friend Class FastChecks
    ''' <summary>Time limit in milliseconds for the next check or copy; callers set it before each call.</summary>
    Public Shared Timeout As Integer = 5000

    ''' <summary>
    ''' Copies a stored document (track reference and version) to sTarget. The copying thread is
    ''' made NetworkSecurity.FastCopyThread, so clearing that field stops the copy. True when the
    ''' target exists afterwards.
    ''' </summary>
    Public Shared Function FastFileCopy(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sTarget As String) As Boolean
        NetworkSecurity.FastCopyThread = Thread.CurrentThread
        NetworkSecurity.FileCopy(nTrackReference, nVersion, sTarget, TimeSpan.FromMilliseconds(Timeout))
        Return File.Exists(sTarget)
    End Function

    ''' <summary>Copies sSource over sTarget within Timeout; True when the target exists afterwards.</summary>
    Public Shared Function FastFileCopy(ByVal sSource As String, ByVal sTarget As String) As Boolean
        NetworkSecurity.FastCopyThread = Thread.CurrentThread
        Try
            NetworkSecurity.FileCopy(sSource, sTarget, True, TimeSpan.FromMilliseconds(Timeout), False)
        Catch
        End Try
        Return File.Exists(sTarget)
    End Function

    ''' <summary>
    ''' Whether sPath exists, asked on a background thread; an answer that takes longer than
    ''' Timeout counts as False.
    ''' </summary>
    Public Shared Function FastFileExists(ByVal sPath As String) As Boolean
        Dim bExists As Boolean = False
        Dim oCheck As New Thread(Sub()
                                     Try
                                         bExists = NetworkSecurity.FileExists(sPath)
                                     Catch
                                     End Try
                                 End Sub)
        oCheck.IsBackground = True
        oCheck.Start()
        If Not oCheck.Join(Timeout) Then Return False
        Return bExists
    End Function
End Class
