' Keeps one shared, lazily created KHData connection and provides helpers that remove the minimize
' or maximize box from a WPF window by editing its native window style. The KHD property returns
' either a usable connection or Nothing, so callers must test the result before using it.
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows
Imports GalvoNix

Partial Friend Class Globals


    Private Const WS_MAXIMIZEBOX = 65536 ' &H10000
    Private Const WS_MINIMIZEBOX = 131072 ' &H20000
    Private Const GWL_Style As Integer = (-16)

    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" _
(ByVal prmlngWindowHandle As Integer, ByVal prmlngIndex As Integer) As Integer

    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" _
(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Private Shared moKHD As KHData
#Region "Global Properties"

    Public Shared ReadOnly Property KHD() As KHData
        Get

            ' A cached connection that has become unusable is disposed and dropped, and this call
            ' returns Nothing without reconnecting; the next call tries a fresh KHData.
            If Not moKHD Is Nothing AndAlso Not moKHD.UsableConnection Then
                Try
                    moKHD.Dispose()
                Catch
                End Try
                moKHD = Nothing
                Return Nothing

            ElseIf Not moKHD Is Nothing Then
                Return moKHD

            End If

            ' Constructor failures are swallowed, leaving moKHD as Nothing so the check below
            ' returns Nothing.
            Try
                moKHD = New KHData
            Catch
            End Try

            If moKHD Is Nothing OrElse Not moKHD.UsableConnection Then
                Try
                    moKHD.Dispose()
                Catch
                End Try
                moKHD = Nothing
                Return Nothing
            End If

            Return moKHD
        End Get
    End Property


#End Region

#Region "Methods"

    Public Shared Sub DisableMinimizeButton(ByVal oWin As Window)

        Dim winHelper = New WindowInteropHelper(oWin)
        ' Handle is zero until the native window exists, so call this after the window's source is
        ' initialized.
        Dim hWnd As IntPtr = winHelper.Handle
        Dim oldStyle As Integer = GetWindowLong(hWnd, GWL_Style)
        ' Set the new style

        oldStyle = oldStyle Or WS_MINIMIZEBOX
        ' Setting the bit with Or and then subtracting it clears the bit whether or not it was
        ' set: &H30000 and &H10000 both end as &H10000.
        oldStyle = oldStyle - WS_MINIMIZEBOX
        SetWindowLong(hWnd, GWL_Style, oldStyle)


    End Sub
    Public Shared Sub DisableMaximizeButton(ByVal oWin As Window)

        Dim winHelper = New WindowInteropHelper(oWin)
        Dim hWnd As IntPtr = winHelper.Handle
        Dim oldStyle As Integer = GetWindowLong(hWnd, GWL_Style)
        ' Set the new style

        oldStyle = oldStyle Or WS_MAXIMIZEBOX
        ' Same clearing step as the minimize case, applied to the maximize bit &H10000.
        oldStyle = oldStyle - WS_MAXIMIZEBOX
        SetWindowLong(hWnd, GWL_Style, oldStyle)


    End Sub

#End Region


End Class
