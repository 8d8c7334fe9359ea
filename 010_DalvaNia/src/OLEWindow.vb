' Finds the native window handle behind a COM or .NET object. The constructor first asks for the
' COM IOleWindow interface and calls GetWindow. Otherwise it reads a late-bound Hwnd property,
' then a Handle property. Every failure is swallowed, leaving IntPtr.Zero. GetHwnd wraps the
' constructor and retries the Hwnd and Handle reads when the result is still zero, so callers get
' zero instead of an exception.
Imports System.Runtime.InteropServices

Public Class OLEWindow
#Region "Win32 API calls"

    ''' <summary>
    ''' The IID and IUnknown base must match the native interface. Method order defines the vtable,
    ''' so GetWindow must stay first.
    ''' </summary>
    <ComImport(), _
     Guid("00000114-0000-0000-C000-000000000046"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
     Private Interface IOleWindow
        Sub GetWindow(<Out()> ByRef phwnd As IntPtr)

        Sub ContextSensitiveHelp( _
         <[In](), MarshalAs(UnmanagedType.Bool)> ByVal fEnterMode As Boolean _
        )
    End Interface


#End Region

    Public Property hWnd() As IntPtr = IntPtr.Zero

    Public Sub New(ByVal oOriginal As Object)
        Dim oleWnd As IOleWindow = Nothing

        ' Attempt to use helper function/wrapper
        Try
            ' For a COM object this performs a QueryInterface; Nothing means the interface is
            ' unsupported.
            oleWnd = TryCast(oOriginal, IOleWindow)
        Catch loEx As Exception

        End Try

        If Not oleWnd Is Nothing Then
            ' run real ole win32 api
            Try
                ' Passing the property ByRef makes VB copy the returned handle back into hWnd
                ' after the call.
                oleWnd.GetWindow(Me.hWnd)
            Catch loEx As Exception

            End Try

        Else
            ' Only reached when IOleWindow is unavailable. A missing or non-numeric Hwnd throws
            ' and resets the handle to zero.
            Try
                ' Attempt to set the window handle to the Hwnd
                Me.hWnd = New IntPtr(CLng(oOriginal.Hwnd))
            Catch
                Me.hWnd = IntPtr.Zero
            End Try

            If Me.hWnd = IntPtr.Zero Then
                Try
                    Me.hWnd = oOriginal.Handle
                Catch
                End Try
            End If
        End If

    End Sub

    Public Shared Function GetHwnd(ByVal oOriginal As Object) As IntPtr
        Dim oRet As IntPtr = IntPtr.Zero

        Dim oWin As OLEWindow = Nothing

        Try
            oWin = New OLEWindow(oOriginal)
        Catch loEx As Exception

        End Try

        If Not oWin Is Nothing Then
            oRet = oWin.hWnd
        End If

        ' This also covers the case where GetWindow succeeded but gave zero, since the constructor
        ' then skips the Hwnd and Handle reads.
        If oRet = IntPtr.Zero Then
            ' Attempt to set the window handle to the Hwnd
            Try
                oRet = New IntPtr(CLng(oOriginal.Hwnd))
            Catch
                oRet = IntPtr.Zero
            End Try

            If oRet = IntPtr.Zero Then
                Try
                    oRet = oOriginal.Handle
                Catch
                End Try
            End If
        End If

        oWin = Nothing
        Return oRet
    End Function
End Class
