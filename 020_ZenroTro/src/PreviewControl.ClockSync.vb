' Reports whether the Windows Time service is set to synchronize the clock by reading the Type
' value under the W32Time Parameters key in the 64-bit view of HKLM. The result is cached in
' mnIsClockSynchronized (0 not yet checked, 1 synchronized, 2 not). OpenChildKey walks the key
' path one level at a time and releases each parent along the way.
Imports System.Windows.Threading
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents
Imports KHWPFPDFViewer
Imports ZenroTro.Globals
Imports GarlaZo
Imports TiffReaderKH
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Security.Cryptography
Imports Vlc.DotNet.Core
Imports Vlc.DotNet.Core.Interops
Imports Vlc.DotNet.Wpf

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "Proc"
    Public Shared ReadOnly Property IsClockSynchronized() As Boolean
        Get
            ' Only state 0 reads the registry. Every exit from this branch stores 1 or 2, so later
            ' calls return the cached answer.
            If mnIsClockSynchronized = 0 Then

                Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing

                Try
                    oRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                Catch ex As Exception
                End Try

                ' A failure in OpenBaseKey is swallowed above and leaves Nothing here, which
                ' counts as not synchronized.
                If oRegKey Is Nothing Then
                    mnIsClockSynchronized = 2
                    Return False
                Else
                    Try
                        ' If a subkey is missing, the next OpenChildKey call receives Nothing and
                        ' throws, which lands in the Catch below and caches 2.
                        oRegKey = OpenChildKey(oRegKey, "SYSTEM")
                        oRegKey = OpenChildKey(oRegKey, "CurrentControlSet")
                        oRegKey = OpenChildKey(oRegKey, "Services")
                        oRegKey = OpenChildKey(oRegKey, "W32Time")
                        oRegKey = OpenChildKey(oRegKey, "Parameters")

                        Dim sTimeSource As String
                        Dim bResult As Boolean
                        ' A missing Type value defaults to "NoSync" and counts as unsynchronized.
                        ' Any other string, such as "NTP", counts as synchronized.
                        sTimeSource = oRegKey.GetValue("Type", "NoSync")

                        If sTimeSource = "NoSync" Then
                            mnIsClockSynchronized = 2
                            bResult = False
                        Else
                            mnIsClockSynchronized = 1
                            bResult = True
                        End If
                        Return bResult
                    Catch
                        mnIsClockSynchronized = 2
                        Return False
                    Finally
                        ' Only the deepest key is still open here, because OpenChildKey already
                        ' disposed of its ancestors.
                        If oRegKey IsNot Nothing Then
                            Try
                                oRegKey.Dispose()
                            Catch
                            End Try
                            oRegKey = Nothing
                        End If
                    End Try
                End If
            ElseIf mnIsClockSynchronized = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Opens a read-only subkey and releases the parent key.
    ''' </summary>
    Private Shared Function OpenChildKey(ByVal oParent As Microsoft.Win32.RegistryKey, ByVal sName As String) As Microsoft.Win32.RegistryKey
        Try
            Return oParent.OpenSubKey(sName, False)
        Finally
            ' The parent is disposed even when the open succeeds, so the caller owns only the
            ' returned child.
            If oParent IsNot Nothing Then
                oParent.Dispose()
            End If
        End Try
    End Function

#End Region

End Class
