Imports GarlaZo

Namespace BL
Partial Friend Class Debug
    ''' <summary>
    ''' This class handles the debugging info, output trace to log file
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared oTraceLog As System.IO.FileStream
    Private Shared oListener As System.Diagnostics.TextWriterTraceListener = Nothing
    Private Shared oBoolSwitch As New System.Diagnostics.BooleanSwitch("oBoolSwitch", "DalvaNia1 General")
    Private Shared oTraceSwitch As New System.Diagnostics.TraceSwitch("oTraceSwitch", "DalvaNia General")
    Private Shared TracePath As String = ""
    Private Shared Property mbInitialised As Boolean
    Private Shared Property mbInitialiseCalled As Boolean
    'Lets have a module-level variable that indicates the current Trace Level
    '
    '0 = no messages
    '1 = basic operational info...no user asserts or errors
    '2 = user errors
    '3 = programmer asserts
    '4 = programmer asserts all through code
    '
    Private Shared nDebugLevel As Integer = 2

    ''' <summary>
    ''' Whether the trace object has been initialised or not
    ''' But only try once.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Shared Property Initialised() As Boolean
        Get
            ' If InitialiseTrace fails before it sets Initialised, the flag stays unset and every
            ' later read tries to initialise again.
            If Not mbInitialiseCalled Then
                InitialiseTrace()
            End If
            ' This reports that initialisation was attempted, not the value stored in
            ' mbInitialised.
            Return mbInitialiseCalled
        End Get
        Set(ByVal Value As Boolean)
            ' Any assignment, even False, marks initialisation as attempted.
            mbInitialiseCalled = True
            mbInitialised = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialise the Trace logging object
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub InitialiseTrace()
        Try
            TracePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\Evlavel\OutlookAddin\Logs"
            If Not System.IO.Directory.Exists(TracePath) Then
                System.IO.Directory.CreateDirectory(TracePath)

            End If

            ' ClearOldDebugFiles reads back the timestamp between the parentheses in this name
            ' using the same "yyyyMMdd-HHmmss" pattern, so the two formats must stay in step.
            oTraceLog = New System.IO.FileStream(TracePath & "\DalvaNiaLog (" & System.DateTime.Now.ToString("yyyyMMdd-HHmmss") & ").txt", IO.FileMode.Append)
            oListener = New System.Diagnostics.TextWriterTraceListener(oTraceLog)
            System.Diagnostics.Trace.AutoFlush = True
            System.Diagnostics.Trace.Listeners.Add(oListener)

            System.Diagnostics.Trace.WriteLineIf(oTraceSwitch.TraceVerbose, "Initialise Trace")

            System.Diagnostics.Debug.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(Console.Out))
            System.Diagnostics.Debug.AutoFlush = True
            ' The flag must be set before the first DebugMessage call. DebugMessage reads
            ' Initialised, and while the flag is unset that read calls InitialiseTrace again.
            Initialised = True
            DebugMessage(1, "Application Started")
            ' This is the version of the assembly that called InitialiseTrace.
            DebugMessage(1, "    Addin Version: " & System.Reflection.Assembly.GetCallingAssembly().GetName.Version.ToString())
            'Delete any old log files that are more than 1 month
            ClearOldDebugFiles()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Add a text debug message to the trace log
    ''' </summary>
    ''' <param name="Level">Trace level</param>
    ''' <param name="dbMessage">Complete message to output to the log file</param>
    ''' <remarks></remarks>
    Friend Shared Sub DebugMessage(ByVal Level As Short, ByVal dbMessage As String)

        Dim bNewDebug As Boolean = False
        Try
            ' Reading Initialised may open the log file, so the first message of the session also
            ' creates the log.
            bNewDebug = Initialised
        Catch
        End Try
        If bNewDebug = True Then
            Try
                If oListener Is Nothing Then
                    Exit Sub
                End If
                ' A level outside 1 to 4 writes nothing but still flushes.
                Select Case Level
                    ' Level 1 is written when DebugLevel is 1 or more.
                    Case 1 ' Low level 
                        If nDebugLevel >= 1 Then
                            oListener.WriteLine(System.DateTime.Now & " -1- " & dbMessage)
                        End If
                    Case 2 ' Intermediate level - errors and warnings
                        If nDebugLevel >= 2 Then
                            oListener.WriteLine(System.DateTime.Now & " -2- " & dbMessage)
                        End If
                    Case 3 ' Highest level - non fatal asserts
                        If nDebugLevel >= 3 Then
                            oListener.WriteLine(System.DateTime.Now & " -3- " & dbMessage)
                        End If
                    Case 4 ' All asserts
                        If nDebugLevel >= 4 Then
                            oListener.WriteLine(System.DateTime.Now & " -4- " & dbMessage)
                        End If
                End Select
                oListener.Flush()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Add a text debug message to the trace log, and Exception information
    ''' </summary>
    ''' <param name="Level">Trace level</param>
    ''' <param name="sCurrentAction">Current action producing the error</param>
    ''' <param name="exDebug">Exception</param>
    ''' <remarks></remarks>
    Friend Shared Sub DebugMessage(ByVal Level As Short, ByVal sCurrentAction As String, ByVal exDebug As Exception)
        Dim bNewDebug As Boolean = False
        Dim sErrorMsg As String = sCurrentAction
        If Not exDebug Is Nothing Then
            sErrorMsg = sErrorMsg & vbCrLf & "Error: " & Globals.ConvertHResultToHexString(exDebug.HResult) & " - " & exDebug.Message
        End If
        If Not exDebug Is Nothing AndAlso Not exDebug.InnerException Is Nothing Then
            sErrorMsg = sErrorMsg & vbCrLf & "Inner Exception: " & Globals.ConvertHResultToHexString(exDebug.InnerException.HResult) & " - " & exDebug.InnerException.Message
        End If
        ' The stack trace is added only when no current action is given.
        If String.IsNullOrEmpty(sCurrentAction) AndAlso Not exDebug Is Nothing AndAlso Not String.IsNullOrEmpty(exDebug.StackTrace) Then
            sErrorMsg = sErrorMsg & vbCrLf & "Stack Trace: " & exDebug.StackTrace
        End If
        Try
            bNewDebug = Initialised
        Catch
        End Try
        If bNewDebug = True Then
            Try
                If oListener Is Nothing Then
                    Exit Sub
                End If
                Select Case Level
                    Case 1 ' Low level 
                        If nDebugLevel >= 1 Then
                            oListener.WriteLine(System.DateTime.Now & " -1- " & sErrorMsg)
                        End If
                    Case 2 ' Intermediate level - errors and warnings
                        If nDebugLevel >= 2 Then
                            oListener.WriteLine(System.DateTime.Now & " -2- " & sErrorMsg)
                        End If
                    Case 3 ' Highest level - non fatal asserts
                        If nDebugLevel >= 3 Then
                            oListener.WriteLine(System.DateTime.Now & " -3- " & sErrorMsg)
                        End If
                    Case 4 ' All asserts
                        If nDebugLevel >= 4 Then
                            oListener.WriteLine(System.DateTime.Now & " -4- " & sErrorMsg)
                        End If
                End Select
                oListener.Flush()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Clear all debug log files but if there are more than 30 days since the log was written
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Shared Function ClearOldDebugFiles() As Boolean

        Try

            Dim sFileList As String()
            sFileList = System.IO.Directory.GetFiles(TracePath)
            Array.Sort(sFileList)

            ' Initialised is already True here because InitialiseTrace sets it before calling this
            ' function.
            If Initialised = True Then
                DebugMessage(3, sFileList.Length.ToString & " Log files found")
            End If
            For Each sFileName As String In sFileList

                Dim sNewFileName As String = sFileName.Replace(TracePath, "")
                Dim iStart As Integer = sNewFileName.IndexOf("(") + 1
                ' A file name without both parentheses makes Substring throw, and the outer Catch
                ' then ends the loop, leaving the remaining files unchecked.
                Dim iEnd As Integer = sNewFileName.IndexOf(")")
                Dim sDate As String = sNewFileName.Substring(iStart, iEnd - iStart)
                Dim ukCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
                Dim dLogDate As Date = Nothing
                Try
                    If Not Date.TryParseExact(sDate, "yyyyMMdd-HHmmss", ukCulture, System.Globalization.DateTimeStyles.None, dLogDate) Then
                        ' Names in the older "dd-MM-yy" form are still parsed so they can age out.
                        Date.TryParseExact(sDate, "dd-MM-yy", ukCulture, System.Globalization.DateTimeStyles.None, dLogDate)
                    End If
                Catch ex As Exception
                    Try
                        dLogDate = Date.ParseExact(sDate, "dd-MM-yy", ukCulture)
                    Catch
                    End Try
                End Try

                ' If neither format parses, dLogDate stays at Date.MinValue, so the difference far
                ' exceeds 30 and the file is deleted.
                Dim lDateDiff As Long = DateDiff(DateInterval.Day, dLogDate, Now())
                ' The file is deleted only when the difference is 31 days or more. The log opened
                ' in this session yields a difference of 0.
                If lDateDiff > 30 Then
                    NetworkSecurity.DeleteFileHard(sFileName)
                End If
            Next
            Return True
        Catch ex As Exception
            DebugMessage(2, "Error in ClearOldDebugFiles : " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Take the debug level from the DAV settings
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub SetDebugLevel()
        Try
            ' An empty setting falls back to level 2.
            If RedemptionCode.CheckString(DavSettings.GetDavValue("DEBUGLEVEL")) = "" Then
                nDebugLevel = 2
            Else
                ' A non-numeric value makes Parse throw, so DebugLevel keeps its previous value
                ' and the error is logged at level 2.
                nDebugLevel = Integer.Parse(DavSettings.GetDavValue("DEBUGLEVEL"))
            End If

        Catch ex As Exception
            DebugMessage(2, "Error in SetDebugLevel : " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
