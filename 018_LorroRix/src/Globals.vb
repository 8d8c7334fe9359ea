' Shared helpers for a WPF desktop program: a logging event raised through DoAskToLog, per-user
' registry lookups, reader-process housekeeping, Win32 window-style changes and cached list icons.
' Registry keys are reached by walking HKCU\Software one level at a time, opening each key and
' creating it when the open yields nothing. Several results are worked out once and then held in
' shared fields: the preview viewer name, the session id, the protected-mode flag and the icon
' images. The icon properties call GetPNGBitmapImage, which loads a Bitmap from embedded
' resources, re-encodes it as PNG and caches the resulting BitmapImage, or Nothing, per
' identifier. KillAdobeProcesses spares exactly the processes in a snapshot such as the one
' MyCurrentAdobeProcesses returns, so taking the snapshot first and killing afterwards removes
' only readers started in between.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Drawing
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Resources

Public Class Globals
    ''' <summary>
    ''' Raised only through DoAskToLog; with no handler attached the raise does nothing, so code
    ''' here can report errors without knowing who records them.
    ''' </summary>
    Public Shared Event AskToLog(ByVal sSource As String, ByVal sMessage As String, ByVal ex As System.Exception)

    Public Shared Sub DoAskToLog(ByVal sSource As String, ByVal sMessage As String, ByVal ex As System.Exception)
        RaiseEvent AskToLog(sSource, sMessage, ex)
    End Sub

    ''' <summary>
    ''' Win32 window style bits and the GetWindowLong index of the style word; each Disable method
    ''' clears one of these bits.
    ''' </summary>
    Const WS_MAXIMIZEBOX As Integer = &H10000
    Const WS_MINIMIZEBOX As Integer = &H20000
    Const WS_SYSMENU As Integer = &H80000
    Const GWL_Style As Integer = (-16)

    Private Declare Function GetWindowLong Lib "user32.dll" Alias _
    "GetWindowLongA" (ByVal prmlngWindowHandle As Integer, _
    ByVal prmlngIndex As Integer) As Integer

    Private Declare Function SetWindowLong Lib "user32.dll" Alias _
            "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, _
            ByVal dwNewLong As Integer) As Integer

    Friend Shared CanAddClientContact As Boolean

    ''' <summary>
    ''' Tri-state cache for IsAdobeProtectedModeEnabled: 0 not yet checked, 1 enabled, 2 disabled or
    ''' unreadable.
    ''' </summary>
    Private Shared mnIsAdobeProtectedModeEnabled As Integer = 0
    ''' <summary>
    ''' Cached session id, where 0 means not yet read.
    ''' </summary>
    Private Shared mnMySession As Integer = 0
    ''' <summary>
    ''' Cached viewer name, where empty means not yet read.
    ''' </summary>
    Private Shared msAdobeViewer As String = String.Empty


    ''' <summary>
    ''' Returns the preview viewer name stored as UseAdobeForPreview in the framework key, reading
    ''' the registry only until a non-empty name has been cached.
    ''' </summary>
    Friend Shared Function GetAdobeViewer() As String
        If Not String.IsNullOrEmpty(msAdobeViewer) Then
            Return msAdobeViewer
        End If
        ' Get the user preference - default to Adobe if it has not already been set
        Dim oFrameWorkRegKey As RegistryKey = GetFrameworkRegistryKey()
        Dim sUseAdobeForPreview As String = CStr(oFrameWorkRegKey.GetValue("UseAdobeForPreview", "Adobe"))
        ' Boolean-style values are rewritten in the registry as viewer names: "False" becomes
        ' "Moon" and "True" becomes the same name used as the default. Any other value, including
        ' the default when the value is absent, is returned as stored.
        If Not sUseAdobeForPreview = "DevExpress" AndAlso Not sUseAdobeForPreview = "GhostScript" Then
            If sUseAdobeForPreview = "False" Then
                oFrameWorkRegKey.SetValue("UseAdobeForPreview", "Moon")
                sUseAdobeForPreview = "Moon"
            ElseIf sUseAdobeForPreview = "True" Then
                oFrameWorkRegKey.SetValue("UseAdobeForPreview", "Adobe")
                sUseAdobeForPreview = "Adobe"
            End If
        End If
        ' Held for the rest of the process, so later registry edits are not seen until restart.
        msAdobeViewer = sUseAdobeForPreview
        Return msAdobeViewer
    End Function

    ''' <summary>
    ''' Opens HKCU\Software\Evlavel\KHFramework with write access. Each level is opened first and
    ''' created only if the open gives nothing. Returns Nothing if any level can be neither opened
    ''' nor created.
    ''' </summary>
    Private Shared Function GetFrameworkRegistryKey() As RegistryKey
        'This function copied from Globals.vb of the Framework , not logged on that
        'we are copying it , just for the record
        Dim sRegistrySubpath As String = "KHFramework"
        Dim oParentKey As RegistryKey = Nothing
        ' An exception on open is swallowed so the create below still gets a chance; only a failed
        ' create ends the walk.
        Try
            oParentKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oParentKey Is Nothing Then
            Try
                oParentKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oParentKey Is Nothing Then Return Nothing

        Dim oEvlaVelKey As RegistryKey = Nothing
        Try
            oEvlaVelKey = oParentKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oEvlaVelKey Is Nothing Then
            Try
                oEvlaVelKey = oParentKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oEvlaVelKey Is Nothing Then Return Nothing

        Dim oKey As RegistryKey = Nothing
        Try
            oKey = oEvlaVelKey.OpenSubKey(sRegistrySubpath, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oKey Is Nothing Then
            Try
                oKey = oEvlaVelKey.CreateSubKey(sRegistrySubpath, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oKey Is Nothing Then Return Nothing
        Return oKey
    End Function

    Public Shared Sub DummySub()
    End Sub

    ''' <summary>
    ''' Kills each AcroRd32 process in this session whose id is not a key of oPreviouslyLoaded.
    ''' Example: with a snapshot holding id 100 and reader processes 100 and 240 running in this
    ''' session, only 240 is killed.
    ''' </summary>
    Public Shared Sub KillAdobeProcesses(oPreviouslyLoaded As Dictionary(Of Integer, Process))
        'First of all, make sure that we only kill the Adobe processes owned by this session.
        'If we're using remote desktop then other sessions may have Adobe processes of their own.

        Dim myProcess() As Process
        myProcess = System.Diagnostics.Process.GetProcessesByName("AcroRd32")
        For Each ImageProcess As Process In myProcess
            If ImageProcess.SessionId = MySessionID Then
                ' Kill fails when the process has already exited or access is denied; the error is
                ' dropped and the loop goes on. If oPreviouslyLoaded is Nothing, ContainsKey
                ' throws here too, so nothing is killed.
                Try
                    If Not oPreviouslyLoaded.ContainsKey(ImageProcess.Id) Then
                        ImageProcess.Kill()
                    End If
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh snapshot on every read, keyed by process id and limited to the current
    ''' session.
    ''' </summary>
    Public Shared ReadOnly Property MyCurrentAdobeProcesses() As Dictionary(Of Integer, Process)
        Get
            Dim toReturn As New Dictionary(Of Integer, Process)
            'First of all, make sure that we only collect the Adobe processes owned by this session.
            'If we're using remote desktop then other sessions may have Adobe processes of their own.
            Dim myProcess() As Process
            myProcess = System.Diagnostics.Process.GetProcessesByName("AcroRd32")
            For Each ImageProcess As Process In myProcess
                If ImageProcess.SessionId = MySessionID Then
                    toReturn.Add(ImageProcess.Id, ImageProcess)
                End If
            Next
            Return toReturn
        End Get
    End Property

    ''' <summary>
    ''' Reads the session of the current process once and caches it; a real session id of 0 looks
    ''' the same as the empty cache, so in that session the process is queried on every read.
    ''' </summary>
    Public Shared ReadOnly Property MySessionID() As Integer
        Get
            If Not mnMySession = 0 Then
                Return mnMySession
            End If
            Dim currentProcess As Process = System.Diagnostics.Process.GetCurrentProcess
            mnMySession = currentProcess.SessionId
            ' Releases the Process object after its session id has been copied out.
            currentProcess.Dispose()
            Return mnMySession
        End Get
    End Property

    ''' <summary>
    ''' Walks down four read-only subkeys under HKCU\Software to the Privileged key and reports
    ''' whether its bProtectedMode value is 1. Any missing key or exception caches 2, so the
    ''' registry is read at most once per process.
    ''' </summary>
    Public Shared ReadOnly Property IsAdobeProtectedModeEnabled() As Boolean
        Get
            If mnIsAdobeProtectedModeEnabled = 2 Then
                Return False
            End If
            If mnIsAdobeProtectedModeEnabled = 1 Then
                Return True
            End If
            Dim oParentKey As RegistryKey = Nothing
            Try
                oParentKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try
            If oParentKey Is Nothing Then
                Try
                    oParentKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                    mnIsAdobeProtectedModeEnabled = 2
                    Return False
                End Try
            End If
            If oParentKey Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If
            Dim oAdobeKey As RegistryKey = Nothing
            Try
                oAdobeKey = oParentKey.OpenSubKey("Adobe", False)
            Catch
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try
            If oAdobeKey Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If
            Try
                oAdobeKey = oAdobeKey.OpenSubKey("Acrobat Reader", False)
            Catch
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try
            If oAdobeKey Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If
            Try
                oAdobeKey = oAdobeKey.OpenSubKey("DC", False)
            Catch
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try
            If oAdobeKey Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            Try
                oAdobeKey = oAdobeKey.OpenSubKey("Privileged", False)
            Catch
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try
            If oAdobeKey Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If
            Try
                ' A missing bProtectedMode counts as enabled because the default passed to
                ' GetValue is 1; a value whose comparison throws falls through to disabled.
                If oAdobeKey.GetValue("bProtectedMode", 1) = 1 Then
                    mnIsAdobeProtectedModeEnabled = 1
                    Return True
                End If
            Catch
            End Try
            mnIsAdobeProtectedModeEnabled = 2
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The window must already have a native handle, otherwise WindowInteropHelper.Handle is zero
    ''' and no window style is changed.
    ''' </summary>
    Public Shared Sub DisableMinimizeButton(ByVal oWin As System.Windows.Window)
        Dim hwnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(oWin).Handle
        'This will disable the control button of the window.
        Dim lngT As Integer
        lngT = GetWindowLong(CType(hwnd, Integer), GWL_Style)
        ' Setting the bit with Or before subtracting it clears the bit whether or not it was set.
        ' Example: style &H00CF0000 stays &H00CF0000 after Or and becomes &H00CD0000; style
        ' &H00C00000 becomes &H00C20000 and then &H00C00000 again.
        lngT = lngT Or WS_MINIMIZEBOX
        lngT = lngT - WS_MINIMIZEBOX
        SetWindowLong(CType(hwnd, Integer), GWL_Style, lngT)
    End Sub

    Public Shared Sub DisableMaximizeButton(ByVal oWin As System.Windows.Window)
        Dim hwnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(oWin).Handle
        'This will disable the control button of the window.
        Dim lngT As Integer
        lngT = GetWindowLong(CType(hwnd, Integer), GWL_Style)
        ' Same Or-then-subtract clear as DisableMinimizeButton, applied to WS_MAXIMIZEBOX.
        lngT = lngT Or WS_MAXIMIZEBOX
        lngT = lngT - WS_MAXIMIZEBOX
        SetWindowLong(CType(hwnd, Integer), GWL_Style, lngT)
    End Sub

    Public Shared Sub DisableSysMenu(ByVal oWin As System.Windows.Window)
        'Figure out the Handle to the SysMenu window...
        Dim hwnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(oWin).Handle

        'This will disable the control button of the window.
        Dim lngT As Integer
        lngT = GetWindowLong(CType(hwnd, Integer), GWL_Style)
        ' Same clear for WS_SYSMENU; a window without a system menu also loses its caption
        ' buttons.
        lngT = lngT Or WS_SYSMENU
        lngT = lngT - WS_SYSMENU
        SetWindowLong(CType(hwnd, Integer), GWL_Style, lngT)
    End Sub

    ''' <summary>
    ''' Turns Nothing or an empty value into "" and anything else into its ToString text; if the
    ''' check or ToString throws, "" is returned instead.
    ''' </summary>
    Public Shared Function CheckString(ByVal obj As Object) As String
        Try
            If obj Is Nothing Or obj = "" Then
                Return ""
            End If
            Return obj.ToString
        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same open-or-create walk as GetFrameworkRegistryKey, for HKCU\Software\Evlavel\KHOUTL.
    ''' Returns Nothing if any level fails.
    ''' </summary>
    Public Shared Function GetKHOUTLRegistryKey() As RegistryKey
        Dim oParentKey As RegistryKey = Nothing
        Try
            oParentKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oParentKey Is Nothing Then
            Try
                oParentKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oParentKey Is Nothing Then Return Nothing

        Dim oEvlaVelKey As RegistryKey = Nothing
        Try
            oEvlaVelKey = oParentKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oEvlaVelKey Is Nothing Then
            Try
                oEvlaVelKey = oParentKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oEvlaVelKey Is Nothing Then Return Nothing

        Dim oKey As RegistryKey = Nothing
        Try
            ' Opened with ReadWriteSubTree so callers can write values through the returned key.
            oKey = oEvlaVelKey.OpenSubKey("KHOUTL", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As System.Exception
        End Try
        If oKey Is Nothing Then
            Try
                oKey = oEvlaVelKey.CreateSubKey("KHOUTL", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End If
        If oKey Is Nothing Then Return Nothing
        Return oKey
    End Function

    ''' <summary>
    ''' Per-icon fields filled on the first read of the matching property. If loading fails the
    ''' field stays Nothing, and each later read calls GetPNGBitmapImage again, which answers from
    ''' its dictionary without touching resources.
    ''' </summary>
    Shared moUnknownIcon As BitmapImage = Nothing
    Shared moWordIcon As BitmapImage = Nothing
    Shared moImageIcon As BitmapImage = Nothing
    Shared moAudioIcon As BitmapImage = Nothing
    Shared moExcelIcon As BitmapImage = Nothing
    Shared moWebPageIcon As BitmapImage = Nothing
    Shared moMailIcon As BitmapImage = Nothing
    Shared moMovieIcon As BitmapImage = Nothing
    Shared moPDFIcon As BitmapImage = Nothing
    Shared moPowerpointIcon As BitmapImage = Nothing

    Public Shared ReadOnly Property PowerpointIcon() As BitmapImage
        Get
            If moPowerpointIcon Is Nothing Then
                moPowerpointIcon = GetPNGBitmapImage("LISTICONPowerpoint")
            End If
            Return moPowerpointIcon
        End Get
    End Property


    Public Shared ReadOnly Property PDFIcon() As BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = GetPNGBitmapImage("LISTICONPDF")
            End If
            Return moPDFIcon
        End Get
    End Property

    Public Shared ReadOnly Property MailIcon() As BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = GetPNGBitmapImage("LISTICONMail")
            End If
            Return moMailIcon
        End Get
    End Property

    Public Shared ReadOnly Property ExcelIcon() As BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = GetPNGBitmapImage("LISTICONExcel")
            End If
            Return moExcelIcon
        End Get
    End Property

    Public Shared ReadOnly Property WebPageIcon() As BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = GetPNGBitmapImage("LISTICONHTML")
            End If
            Return moWebPageIcon
        End Get
    End Property

    Public Shared ReadOnly Property AudioIcon() As BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = GetPNGBitmapImage("LISTICONAudio")
            End If
            Return moAudioIcon
        End Get
    End Property

    Public Shared ReadOnly Property MovieIcon() As BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = GetPNGBitmapImage("LISTICONMovie")
            End If
            Return moMovieIcon
        End Get
    End Property


    Public Shared ReadOnly Property ImageIcon() As BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = GetPNGBitmapImage("LISTICONImage")
            End If
            Return moImageIcon
        End Get
    End Property

    Public Shared ReadOnly Property WordIcon() As BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = GetPNGBitmapImage("LISTICONWord")
            End If
            Return moWordIcon
        End Get
    End Property

    Public Shared ReadOnly Property UnknownIcon() As BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = GetPNGBitmapImage("LISTICONUnknown")
            End If
            Return moUnknownIcon
        End Get
    End Property


    ''' <summary>
    ''' Per-identifier image cache; Nothing entries mark identifiers that failed, so their resource
    ''' lookup is not retried.
    ''' </summary>
    Shared colPNGBitmapImages As New Dictionary(Of String, BitmapImage)

    ''' <summary>
    ''' Loads the Bitmap named sIdentifier from the assembly's ListImages resources, falling back to
    ''' a resource set named after the assembly plus ".en-IE", and returns it as a BitmapImage.
    ''' Every outcome is cached except an empty identifier and an unreadable assembly name.
    ''' </summary>
    Friend Shared Function GetPNGBitmapImage(sIdentifier As String) As BitmapImage
        Dim oBitmap As Bitmap = Nothing
        Dim oResources As ResourceManager
        Const ksResource As String = "ListImages"

        If String.IsNullOrEmpty(sIdentifier) Then Return Nothing
        If colPNGBitmapImages.ContainsKey(sIdentifier) Then
            Return colPNGBitmapImages.Item(sIdentifier)
        End If

        Dim sAssy As String = ""
        Try
            sAssy = Assembly.GetExecutingAssembly.GetName.ToString
            ' A display name reads "Name, Version=..., Culture=..., PublicKeyToken=..."; cutting
            ' at the first comma keeps the simple name, which prefixes embedded resource names.
            sAssy = sAssy.Substring(0, sAssy.IndexOf(","))
        Catch ex As System.Exception

        End Try
        If String.IsNullOrEmpty(sAssy) Then
            'Don't cache the image because there is a chance that the code we're calling down will have a good assembly token
            Return Nothing
        End If
        Try
            oResources = New System.Resources.ResourceManager(sAssy & "." & ksResource,
                                                                  Assembly.GetExecutingAssembly)
        Catch ex As System.Exception
            ' A Nothing manager makes GetObject below throw, which sends control to the en-IE
            ' fallback.
            oResources = Nothing
        End Try

        'Assume that the designated resx file is always in English.
        Try
            ' GetObject returns Object and the assignment casts it to Bitmap at run time, so a
            ' resource of another type throws and takes the fallback too. A missing resource set
            ' throws, while a missing name inside a found set returns Nothing and is cached as a
            ' failure below.
            oBitmap = oResources.GetObject(sIdentifier)
        Catch ex As System.Exception
            'try the en-IE resources
            Try
                oResources = New System.Resources.ResourceManager(sAssy & ".en-IE", Assembly.GetExecutingAssembly)
            Catch ex2 As System.Exception
                ' Failures are cached as Nothing so later calls with this identifier return at
                ' once.
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
            Try
                oBitmap = oResources.GetObject(sIdentifier)
            Catch ex2 As System.Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
        End Try
        If oBitmap Is Nothing Then
            colPNGBitmapImages.Add(sIdentifier, Nothing)
            Return Nothing
        End If

        Dim oStream As MemoryStream = Nothing
        Try
            oStream = New MemoryStream
            ' Re-encoding as PNG gives WPF a byte stream it can decode; the GDI+ Bitmap is not
            ' needed after this and is disposed below.
            oBitmap.Save(oStream, System.Drawing.Imaging.ImageFormat.Png)
        Catch ex As System.Exception
            Try
                oStream.Dispose()
            Catch ex2 As System.Exception

            End Try
            Try
                oStream = Nothing
            Catch ex2 As System.Exception

            End Try
        End Try
        oBitmap.Dispose()
        oBitmap = Nothing
        ' oStream is Nothing only when the PNG save failed.
        If oStream Is Nothing Then
            colPNGBitmapImages.Add(sIdentifier, Nothing)
            Return Nothing
        End If

        Dim oMyBitMap As BitmapImage = Nothing
        Try
            oMyBitMap = New BitmapImage
            oMyBitMap.BeginInit()
            ' The BitmapImage gets its own copy of the bytes, so disposing oStream afterwards
            ' leaves the image's source intact.
            oMyBitMap.StreamSource = New MemoryStream(oStream.ToArray)
            oMyBitMap.EndInit()
            Try
                oStream.Dispose()
            Catch ex As System.Exception

            End Try
            oStream = Nothing
        Catch ex As System.Exception
            If Not oStream Is Nothing Then
                Try
                    oStream.Dispose()
                Catch ex2 As System.Exception

                End Try
                oStream = Nothing
            End If
            If Not oMyBitMap Is Nothing Then
                Try
                    oMyBitMap.EndInit()
                Catch ex2 As System.Exception

                End Try
                Try
                    oMyBitMap = Nothing
                Catch ex2 As System.Exception
                    colPNGBitmapImages.Add(sIdentifier, Nothing)
                    Return Nothing
                End Try
            End If
        End Try
        ' Caches the result so each identifier is resolved from resources only once.
        colPNGBitmapImages.Add(sIdentifier, oMyBitMap)
        Return oMyBitMap
    End Function
End Class
