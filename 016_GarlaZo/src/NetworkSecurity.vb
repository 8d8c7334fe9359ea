' Works out the content type of files, maps content types to file extensions, and exposes shared
' events and pass-through helpers so the host application can supply busy state, logging, document
' text and reconnection. GetMimeFromFile reads the file and passes its bytes to GetMimeFromBytes,
' which first asks the urlmon sniffer and then falls back to GetMimeFromMagicNumbers when the
' sniffer gives the generic binary type. A zip result is refined by GetMimeFromXZIP, which opens
' the archive and looks for the main part of a Word, Excel or PowerPoint package. The
' event-raising members only forward their arguments, so what happens depends on the handlers
' attached to the shared events.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO
Imports LanneVan
Imports System.Web
Imports System.Security.Principal
Imports System.Management
Imports GalvoNix
Imports System.Threading
Imports IManIntegration.HeartBeat

Partial Public Class NetworkSecurity

   ''' <summary>
   ''' RTF message body for a document that cannot be converted; the %01 token after "Reason:" is a
   ''' placeholder for the reason text, and the vbCrLf joins keep the RTF groups on separate lines.
   ''' </summary>
   Private Const msUnableToConvertDocument As String = "{\rtf1\ansi\ansicpg1252\deff0\nouicompat\deflang1033{\fonttbl{\f0\fnil\fcharset0 Calibri;}}" & vbCrLf & _
      "{\*\generator Riched20 10.0.22000}\viewkind4\uc1 " & vbCrLf & _
      "\pard\ri-22\sa200\sl276\slmult1\f0\fs40\lang9 Cannot convert document for\line Preview or inclusion in Briefs\par" & vbCrLf & vbCrLf & _
      "\pard\sa200\sl276\slmult1\par" & vbCrLf & _
      "Reason: \line %01\fs22\par" & vbCrLf & _
      "}"

   ''' <summary>
   ''' Shared events let the host hook in behaviour; RaiseEvent with no handler attached does
   ''' nothing, so each wrapper below has no effect when nothing is subscribed.
   ''' </summary>
   Public Shared Event SetBusy As SetBusyEventHandler
   Public Shared Event Reconnect As ReconnectEventHandler
   Public Shared Event MirrorCreated As MirrorCreatedEventHandler

   Public Shared Event GetDocumentText As GetDocumentTextEventHandler
   Public Shared Event LogHandledError As LogHandledErrorEventHandler
   Public Shared Event LogDebugError As LogDebugErrorEventHandler
   Public Shared Event NavigateToOpenDocument As NavigateToOpenDocumentEventHandler

   Public Shared Event StartStopwatch As StartStopwatchEventHandler
   Public Shared Event GetStopwatchMilliseconds As GetStopwatchMillisecondsEventHandler

   ''' <summary>
   ''' Copied into each KHData built by GetKHD; whatever it holds at that moment, including Nothing,
   ''' is what the new object carries.
   ''' </summary>
   Public Shared CurrentHandlerCode As String

   ''' <summary>
   ''' Win32 content sniffer; SizeParamIndex:=3 tells the marshaller that cbSize gives the buffer
   ''' length, and ppwzMimeOut receives a COM-allocated wide string that GetMimeFromBytes frees with
   ''' FreeCoTaskMem.
   ''' </summary>
   <DllImport("urlmon.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True, _
      SetLastError:=False)>
   Private Shared Function FindMimeFromData( _
        ByVal pBC As IntPtr, _
        <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl As String, _
        <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.U1, _
            SizeParamIndex:=3)> ByVal pBuffer As Byte(), _
        ByVal cbSize As Integer, _
        <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzMimeProposed As String, _
        ByVal dwMimeFlags As Integer, _
        ByRef ppwzMimeOut As IntPtr, _
        ByVal dwReserved As Integer _
    ) As Integer
   End Function
   Public Shared FastCopyThread As Thread = Nothing

   ''' <summary>
   ''' Flags default to 0 and the credential and folder strings default to Nothing until they are
   ''' assigned.
   ''' </summary>
   Private Shared mnUseClientDocumentFolderSecurity As Integer = 0
   Private Shared mnUseCheckoutFunctionality As Integer = 0
   Private Shared mnAlwaysSaveNewVersion As Integer = 0
   Private Shared mnReplaceFileAsNewVersion As Integer = 0
   Private Shared mnReplaceXLS As Integer = 0
   Private Shared msClientDocumentsSecurityUserName As String = Nothing
   Private Shared msClientDocumentsSecurityPassword As String = Nothing
   Private Shared msClientDocumentsSecurityUser As String = Nothing
   Private Shared msClientDocumentsSecurityDomain As String = Nothing
   Private Shared msSCWPFolder As String = Nothing
   Private Shared mnUsePrecedentsFolderSecurity As Integer = 0
   Private Shared msPrecedentsSecurityUserName As String = Nothing
   Private Shared msPrecedentsSecurityPassword As String = Nothing
   Private Shared msPrecedentsSecurityUser As String = Nothing
   Private Shared msPrecedentsSecurityDomain As String = Nothing
   Private Shared msPrecedentsFolder As String = Nothing
   ''' <summary>
   ''' Upper-case hexadecimal digit for each value 0 to 15, in order.
   ''' </summary>
   Private Shared sHexDigits() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}

   ''' <summary>
   ''' Writes one error report per call to a new file under the temp folder, creating the GarlaZo
   ''' and Log subfolders when they are missing.
   ''' </summary>
   Private Shared Sub LogPrivateDebugError(ByVal sError As String, ByVal sStackTrace As String)

      Dim sLogFile As String = Path.GetTempPath()

      sLogFile = Path.Combine(sLogFile, "GarlaZo")
      If Not Directory.Exists(sLogFile) Then
         Directory.CreateDirectory(sLogFile)
      End If

      sLogFile = Path.Combine(sLogFile, "Log")
      If Not Directory.Exists(sLogFile) Then
         Directory.CreateDirectory(sLogFile)
      End If

      ' The file name is the local time to the millisecond, so two calls in the same millisecond
      ' produce the same name and the later WriteAllText replaces the earlier report.
      sLogFile = Path.Combine(sLogFile, DateTime.Now.ToString("yyyy-MM-dd-HHmmssfff") & ".log")

      sError = "Error: " & vbCrLf & sError
      sError = sError & vbCrLf & vbCrLf & "Stack Trace: " & sStackTrace

      File.WriteAllText(sLogFile, sError)

   End Sub

   ''' <summary>
   ''' Returns the mime type for a given file.
   ''' </summary>
   ''' <param name="sFile">Full path to the file.</param>
   ''' <returns>Mime type of the file. Empty if anything goes wrong.</returns>
   Public Shared Function GetMimeFromFile(ByVal sFile As String) As String

      Dim data(-1) As Byte
      Dim sMime As String = String.Empty
      Dim bIsZip As Boolean

      Try
         If File.Exists(sFile) Then
            ' The whole file is read into memory, but only the first 256 bytes go to the sniffer;
            ' the magic-number fallback scans the full array.
            data = File.ReadAllBytes(sFile)
         Else
            Return String.Empty
         End If

         sMime = GetMimeFromBytes(data)
         bIsZip = (sMime = "application/x-zip-compressed")
         ' Only a zip result needs the archive opened; for example, an Office Open XML archive
         ' that sniffs as zip is then reported by GetMimeFromXZIP as its Word, Excel or PowerPoint
         ' package type.
         If Not bIsZip Then Return sMime

         sMime = GetMimeFromXZIP(sFile)
         Return sMime

      Catch
      End Try

      ' Reached when any step throws, for example when the file becomes unreadable between the
      ' Exists check and the read.
      Return String.Empty
   End Function

   ''' <summary>
   ''' Returns the mime type of some file bytes.
   ''' </summary>
   ''' <param name="data">Bytes to exam for mime type</param>
   ''' <returns>Mime type of the bytes.</returns>
   Private Shared Function GetMimeFromBytes(ByVal data As Byte()) As String

      Dim mimePtr As New IntPtr
      ' The sniffer is given at most 256 bytes; Math.Min keeps cbSize within shorter arrays, so a
      ' 100-byte file passes 100.
      Dim dataSize As Integer = 256
      Dim mimeType As String = "application/octet-stream"

      If data Is Nothing Then
         Throw New ArgumentNullException("data", "Hey, data is null.")
      End If

      Try
         'call URLMon to get the mime type as a string or pointer
         mimePtr = IntPtr.Zero
         ' The returned HRESULT is ignored; on failure mimePtr stays IntPtr.Zero, PtrToStringUni
         ' returns Nothing, and the check below turns that into the generic binary type.
         FindMimeFromData(IntPtr.Zero, Nothing, data, Math.Min(dataSize, data.Length), Nothing, 0, mimePtr, 0)
         mimeType = Marshal.PtrToStringUni(mimePtr)
      Catch ex As AccessViolationException
         mimeType = "application/octet-stream"
      Finally
         'if the api returned a pointer
         If Not mimePtr.Equals(IntPtr.Zero) Then
            'free it according to MSDN 
            Marshal.FreeCoTaskMem(mimePtr)
         End If
      End Try

      'check if we gotten a valid mime type from the function
      Try
         mimeType = If(mimeType IsNot Nothing AndAlso Not String.IsNullOrEmpty(mimeType), mimeType, "application/octet-stream")
      Catch ex As AccessViolationException
         Return "application/octet-stream"
      End Try

      ' The sniffer reports unrecognised binary data as the generic type, so only that result is
      ' re-examined by the header checks; any other answer is kept as is.
      If mimeType = "application/octet-stream" Then
         Try
            mimeType = GetMimeFromMagicNumbers(data)
         Catch
            Return "application/octet-stream"
         End Try
      End If

      Return mimeType

   End Function

   ''' <summary>
   ''' Recognises a compound-file header and chooses between the legacy Word, PowerPoint and Excel
   ''' types; anything else, and any array of 32 bytes or fewer, gets the generic binary type.
   ''' </summary>
   Private Shared Function GetMimeFromMagicNumbers(ByVal data As Byte()) As String

      Dim sDefaultMime As String = "application/octet-stream"

      ' This length guard keeps the fixed header reads at offsets 0 to 26 in range.
      If data.Length <= 32 Then
         Return sDefaultMime
      End If

      Try
         ' Eight signature bytes plus the bytes at offsets 24 and 25 must all match; And evaluates
         ' every comparison instead of short-circuiting, which is harmless because every index is
         ' under 32.
         If data(0) = &HD0 And data(1) = &HCF And data(2) = &H11 And data(3) = &HE0 And _
            data(4) = &HA1 And data(5) = &HB1 And data(6) = &H1A And data(7) = &HE1 And _
            data(24) = &H3E And data(25) = 0 Then

            ' Byte 26 selects where document data is looked for: a value of 3 gives offset 512. In
            ' this branch data(0) is already known to be nonzero, so any other value gives 4096.
            Dim nDocStart As Integer = 0
            If data(26) = 3 Then
               nDocStart = 512
            ElseIf data(0) <> 0 Then
               nDocStart = 4096
            End If

            ' A two-byte marker at the start offset means Word; for a file shorter than nDocStart
            ' + 2 bytes this read throws, and the outer Catch returns the generic type.
            If data(nDocStart) = &HEC And data(nDocStart + 1) = &HA5 Then
               Return "application/msword"
            End If

            Try
               ' Tests every offset for a fixed sequence of 19 byte values at every second
               ' position, the layout of UTF-16 text with its high bytes skipped; the bound
               ' data.Length - 39 keeps nPos + 36 inside the array.
               For nPos As Integer = nDocStart To data.Length - 39
                  If (data(nPos) = 80 And data(nPos + 2) = 111) AndAlso _
                     (data(nPos + 4) = 119 And data(nPos + 6) = 101) AndAlso _
                     (data(nPos + 8) = 114 And data(nPos + 10) = 80) AndAlso _
                     (data(nPos + 12) = 111 And data(nPos + 14) = 105) AndAlso _
                     (data(nPos + 16) = 110 And data(nPos + 18) = 116) AndAlso _
                     (data(nPos + 20) = 32 And data(nPos + 22) = 68) AndAlso _
                     (data(nPos + 24) = 111 And data(nPos + 26) = 99) AndAlso _
                     (data(nPos + 28) = 117 And data(nPos + 30) = 109) AndAlso _
                     (data(nPos + 32) = 101 And data(nPos + 34) = 110) AndAlso _
                     data(nPos + 36) = 116 Then
                     Return "application/vnd.ms-powerpoint"
                  End If
               Next
            Catch
            End Try

            ' A compound file with neither marker is reported as Excel, so any other compound-file
            ' document also ends up here.
            Return "application/vnd.ms-excel"
         End If
      Catch
      End Try

      Return sDefaultMime

   End Function

   Private Shared Function GetMimeFromXZIP(ByVal sFileName As String) As String

      Dim sc As LanneVan.ZipFile = Nothing

      Try
         sc = New ZipFile(sFileName)
         ' Checks run in the order Word, Excel, PowerPoint, so an archive that holds more than one
         ' of these parts is reported as the first one found.
         If sc.ContainsEntry("word\document.xml") Then
            Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
         End If

         If sc.ContainsEntry("xl\workbook.xml") Then
            Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
         End If

         If sc.ContainsEntry("ppt\presentation.xml") Then
            Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
         End If

      Catch ex As Exception
         ' A file that cannot be opened as an archive keeps the generic zip type instead of making
         ' GetMimeFromFile fail.
         Return "application/x-zip-compressed"
      Finally
         ' The Finally disposes the archive on every path, including the early Returns above.
         If Not sc Is Nothing Then
            sc.Dispose()
         End If
         sc = Nothing
      End Try

      Return "application/x-zip-compressed"

   End Function

   ''' <summary>
   ''' Returns the file extension for a given mime type.
   ''' </summary>
   ''' <param name="sMimeType"></param>
   ''' <returns>Expected file extension for the mime type. If the mime type is
   ''' unknown, the text after the last slash is returned if there is one;
   ''' otherwise, the argument is returned unchanged.</returns>
   Public Shared Function GetExtensionForMimeType(ByVal sMimeType As String) As String


      ' Null input throws on ToLower; the prefix tests ignore case, but the returned suffix keeps
      ' the caller's case, so image/PNG gives .PNG.
      If sMimeType.ToLower.IndexOf("image/") = 0 Then
         GetExtensionForMimeType = "." & sMimeType.Substring("image/".Length)
         Select Case GetExtensionForMimeType.ToLower
            ' image/pjpeg and image/jpeg both give .jpg, and image/x-png gives .png.
            Case ".pjpeg", ".jpeg"
               Return ".jpg"
            Case ".x-png"
               Return ".png"
            Case Else
               Return GetExtensionForMimeType
         End Select
      End If

      ' Known application subtypes map to Office or PDF extensions; any other application type,
      ' for example application/zip, returns .txt instead of its subtype.
      If sMimeType.ToLower.IndexOf("application/") = 0 Then
         GetExtensionForMimeType = "." & sMimeType.Substring("application/".Length)
         Select Case GetExtensionForMimeType.ToLower
            Case ".pdf"
               Return GetExtensionForMimeType
            Case ".msword"
               Return ".doc"
            Case ".vnd.ms-excel"
               Return ".xls"
            Case ".vnd.ms-powerpoint"
               Return ".ppt"
            Case ".vnd.openxmlformats-officedocument.wordprocessingml.document"
               Return ".docx"
            Case ".vnd.openxmlformats-officedocument.spreadsheetml.sheet"
               Return ".xlsx"
            Case ".vnd.openxmlformats-officedocument.presentationml.presentation"
               Return ".pptx"
            Case ".vnd.ms-word.document.macroenabled.12"
               Return ".docm"
            Case ".vnd.ms-excel.sheet.macroenabled.12"
               Return ".xlsm"
            Case ".vnd.ms-powerpoint.presentation.macroenabled.12"
               Return ".pptm"
            Case Else
               Return ".txt"
         End Select
      End If

      If sMimeType.ToLower.IndexOf("text/") = 0 Then Return ".txt"

      ' For other types, an argument without a slash is kept whole; otherwise only the part after
      ' the last slash is kept, so video/mp4 gives mp4 with no leading dot.
      If sMimeType.IndexOf("/") < 0 Then
         GetExtensionForMimeType = sMimeType
      Else
         Try
            GetExtensionForMimeType = sMimeType.Substring(sMimeType.LastIndexOf("/") + 1)
         Catch
            Return ".txt"
         End Try
      End If

      ' Sanity check
      If GetExtensionForMimeType.IndexOf(".") > -1 Then
         ' When the result contains a dot, only the text from the last dot onward is kept, so
         ' audio/x.y gives .y and a bare report.pdf gives .pdf.
         Try
            GetExtensionForMimeType = GetExtensionForMimeType.Substring( _
                GetExtensionForMimeType.LastIndexOf("."))
         Catch
            Return ".txt"
         End Try
      End If

      Return GetExtensionForMimeType

   End Function

   Public Shared Sub DoSetBusy()
      RaiseEvent SetBusy()
   End Sub

   Public Shared ReadOnly Property IsAzureDatabase As Boolean
      Get
         Return Globals.IsAzureDatabase
      End Get
   End Property

   Private Shared ReadOnly Property EvlavelTempFolderPath As String
      Get
         Return Globals.FrameworkTempFolderPath
      End Get
   End Property
   ''' <summary>
   ''' The text comes from whichever handler is attached to GetDocumentText; with none attached,
   ''' sDocumentText is left as the caller passed it.
   ''' </summary>
   Friend Shared Sub GetDocumentTextExternally(ByVal sFile As String, ByRef sDocumentText As String)
      RaiseEvent GetDocumentText(sFile, sDocumentText)
   End Sub

   Friend Shared Sub DoLogDebugError(ByVal ex As Exception, ByVal sProcedure As String, ByVal sCurrentAction As String)
      RaiseEvent LogDebugError(ex, sProcedure, sCurrentAction)
   End Sub

   ''' <summary>
   ''' Builds a KHData carrying CurrentHandlerCode and the application name; if construction or
   ''' setup throws, the partly built object is disposed and Nothing is returned.
   ''' </summary>
   Friend Shared Function GetKHD() As KHData
      Dim khd As KHData = Nothing
      Try
         khd = New KHData
         khd.CurrentHandlerCode = CurrentHandlerCode
         khd.ApplicationName(GetMyAppName())
      Catch ex As Exception
         Try
            If khd Is Nothing = False Then
               Try
                  khd.Dispose()
               Catch
               End Try
               khd = Nothing
            End If
         Catch
         End Try
      End Try
      ' A non-empty AzureError passes the same object to ReconnectAndGetKHD before it is returned;
      ' a Nothing result skips this step.
      If khd IsNot Nothing AndAlso String.IsNullOrEmpty(khd.AzureError) = False Then
         NetworkSecurity.ReconnectAndGetKHD(khd)
      End If
      Return khd
   End Function

End Class
