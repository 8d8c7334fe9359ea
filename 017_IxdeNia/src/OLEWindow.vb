' IxdeNia's OLEWindow (missing from the sources): brings an Office document window to the front through its IOleWindow handle.
Imports System.Runtime.InteropServices

<ComImport, Guid("00000114-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IOleWindow
    Sub GetWindow(ByRef phwnd As IntPtr)
    Sub ContextSensitiveHelp(<MarshalAs(UnmanagedType.Bool)> fEnterMode As Boolean)
End Interface

Friend NotInheritable Class OLEWindow
    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>Activates the window in its host and, where it exposes a window handle, makes it the foreground window.</summary>
    Public Shared Sub BringToFore(oWindow As Object)
        If oWindow Is Nothing Then Return
        Try
            oWindow.Activate()
        Catch
        End Try
        Dim oOle As IOleWindow = TryCast(oWindow, IOleWindow)
        If oOle Is Nothing Then Return
        Dim hWnd As IntPtr = IntPtr.Zero
        Try
            oOle.GetWindow(hWnd)
            If hWnd <> IntPtr.Zero Then SetForegroundWindow(hWnd)
        Catch
        End Try
    End Sub
End Class
