' Adds shared helpers to Globals for folder housekeeping and string handling. The two folder
' properties build LocalApplicationData\Evlavel\<run name> from GetMyRunName, with Temp below it
' for the temp property, and cache each path once it is made. CreateATempFolder makes a fresh
' GUID-named folder under the temp path and can first sweep older ones through ClearFolder, which
' removes files with DeleteFileHard before it deletes folders. HasDevExpressViewer and
' CreateDevExpressViewer look for KHPDFPreviewer.dll beside the running assembly and keep what
' they find in shared fields. HTMLEncode, SplitSearchStrings and MakeFilePathEvenSafer reshape
' text for HTML output, search terms and file names. Many steps catch their own exceptions and
' report failure as an empty string or Nothing.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web

Partial Class Globals
    ''' <summary>
    ''' These caches are filled only on success by the two folder properties, so an empty value
    ''' means the path is not yet resolved.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String
    Private Shared msEvlavelApplicationFolderPath As String

    Private Shared moDevExpressViewerType As Type = Nothing
    Private Shared moDevExpressViewerAssembly As System.Reflection.Assembly = Nothing
    ''' <summary>
    ''' This three-state cache is read by HasDevExpressViewer. 0, the value Nothing gives an
    ''' Integer, means not yet checked; 1 means the DLL was found; 2 means it was not found or the
    ''' check threw. Once the value is 1 or 2, the check does not run again for the life of the
    ''' process.
    ''' </summary>
    Private Shared mnHasDevExpressViewer As Integer = Nothing
    Shared ReadOnly Property HasDevExpressViewer() As Boolean
        Get

            ' The field is an Integer, so comparing it with Nothing compares it with 0, and this
            ' block runs only until a result is stored.
            If mnHasDevExpressViewer = Nothing Then
                Try

                    If GarlaZo.NetworkSecurity.FileExists(IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "KHPDFPreviewer.dll")) Then
                        mnHasDevExpressViewer = 1
                    Else
                        mnHasDevExpressViewer = 2
                    End If

                Catch ex As Exception
                    ' A check that throws counts as not found, so the property never throws.
                    mnHasDevExpressViewer = 2
                End Try
            End If
            If mnHasDevExpressViewer = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Loads KHPDFPreviewer.dll from this assembly's folder once, then returns a new
    ''' EvlavelPDFPreviewer on each call. Any failure to load the file, find the type or construct
    ''' it gives Nothing; no exception reaches the caller.
    ''' </summary>
    Shared Function CreateDevExpressViewer() As Object

        ' A failed LoadFile leaves the field Nothing, so the next call tries to load the file
        ' again instead of caching the failure.
        Try
            If moDevExpressViewerAssembly Is Nothing Then
                moDevExpressViewerAssembly = System.Reflection.Assembly.LoadFile(IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "KHPDFPreviewer.dll"))
            End If
        Catch ex As Exception
        End Try
        If moDevExpressViewerAssembly IsNot Nothing Then
            Try
                If moDevExpressViewerType Is Nothing Then
                    ' Assembly.GetType with only a name returns Nothing when the type is absent,
                    ' so a missing type is looked up again on the next call.
                    moDevExpressViewerType = moDevExpressViewerAssembly.GetType("KHPDFPreviewer.EvlavelPDFPreviewer")
                End If
            Catch ex As Exception
            End Try
        End If

        Try
            If moDevExpressViewerType IsNot Nothing Then
                ' A new object is made on each call from the cached type, which needs a
                ' parameterless constructor; if construction throws, the caller gets Nothing.
                Return Activator.CreateInstance(moDevExpressViewerType)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns LocalApplicationData\Evlavel\&lt;run name&gt;\Temp, creating each level as needed,
    ''' or an empty string if any step fails. Only a successful path is cached, so a failure is
    ''' retried on every read.
    ''' </summary>
    Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get

            Dim sEvlavel As String = ""
            Dim bisset As Boolean

            ' Get (and create if necessary ) "C:\Users\[user]\AppData\Local\Evlavel\[appName]\Temp\"

            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If

            Try
                sEvlavel = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch exx As Exception

            End Try

            ' GetFolderPath returns an empty string when the special folder does not exist, and
            ' then the system temp path becomes the base instead.
            If sEvlavel = "" Then
                Try
                    ' As a backup, try the Temp Folder
                    sEvlavel = System.IO.Path.GetTempPath
                Catch ex As Exception

                End Try

            End If

            bisset = False

            If sEvlavel = "" Then Return ""

            Try
                ' GetTempPath ends in a backslash, so for example C:\Temp\ becomes C:\Temp here.
                ' Path.Combine would join either form, so this only normalises the string that
                ' ends up cached.
                If Right(sEvlavel, 1) = "\" Then
                    sEvlavel = sEvlavel.Substring(0, sEvlavel.Length - 1)
                End If
            Catch ex As Exception
            End Try

            Try
                ' An exception here leaves bisset False, which is handled the same as a missing
                ' folder.
                bisset = IO.Directory.Exists(sEvlavel)
            Catch ex As Exception

            End Try

            ' The base folder must already exist; only the Evlavel levels below it are created.
            If Not bisset Then
                Return ""
            End If

            sEvlavel = IO.Path.Combine(sEvlavel, "Evlavel")
            Try
                If Not IO.Directory.Exists(sEvlavel) Then
                    ' CreateDirectory also succeeds when the folder already exists, so another
                    ' process creating it between the Exists check and this call does not cause
                    ' the empty return.
                    IO.Directory.CreateDirectory(sEvlavel)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' For example, a process named MyApp gives ...\Evlavel\MyApp, then
            ' ...\Evlavel\MyApp\Temp.
            sEvlavel = IO.Path.Combine(sEvlavel, GetMyRunName())
            Try
                If Not IO.Directory.Exists(sEvlavel) Then
                    IO.Directory.CreateDirectory(sEvlavel)
                End If
            Catch ex As Exception
                Return ""
            End Try
            sEvlavel = IO.Path.Combine(sEvlavel, "Temp")
            Try
                If Not IO.Directory.Exists(sEvlavel) Then
                    IO.Directory.CreateDirectory(sEvlavel)
                End If
            Catch ex As Exception
                Return ""
            End Try

            msEvlavelTempFolderPath = sEvlavel
            Return sEvlavel

        End Get

    End Property
    ''' <summary>
    ''' Same steps as EvlavelTempFolderPath without the Temp level. It has its own cache, and an
    ''' empty result is retried on the next read.
    ''' </summary>
    Shared ReadOnly Property EvlavelApplicationFolderPath() As String
        Get

            Dim sEvlavel As String = ""
            Dim bisset As Boolean

            ' Get (and create if necessary ) "C:\Users\[user]\AppData\Local\Evlavel\[appName]\"

            If Not String.IsNullOrEmpty(msEvlavelApplicationFolderPath) Then
                Return msEvlavelApplicationFolderPath
            End If

            Try
                sEvlavel = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch exx As Exception

            End Try

            If sEvlavel = "" Then
                Try
                    ' As a backup, try the Temp Folder
                    sEvlavel = System.IO.Path.GetTempPath
                Catch ex As Exception

                End Try

            End If

            bisset = False

            If sEvlavel = "" Then Return ""

            Try
                If Right(sEvlavel, 1) = "\" Then
                    sEvlavel = sEvlavel.Substring(0, sEvlavel.Length - 1)
                End If
            Catch ex As Exception
            End Try

            Try
                bisset = IO.Directory.Exists(sEvlavel)
            Catch ex As Exception

            End Try

            If Not bisset Then
                Return ""
            End If

            sEvlavel = IO.Path.Combine(sEvlavel, "Evlavel")
            Try
                If Not IO.Directory.Exists(sEvlavel) Then
                    IO.Directory.CreateDirectory(sEvlavel)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' This run-name level is the final one here. EvlavelTempFolderPath adds Temp beneath
            ' this same folder, so the two paths share a parent.
            sEvlavel = IO.Path.Combine(sEvlavel, GetMyRunName())
            Try
                If Not IO.Directory.Exists(sEvlavel) Then
                    IO.Directory.CreateDirectory(sEvlavel)
                End If
            Catch ex As Exception
                Return ""
            End Try

            msEvlavelApplicationFolderPath = sEvlavel
            Return sEvlavel

        End Get

    End Property
    ''' <summary>
    ''' Returns the full path of a newly created, empty folder under EvlavelTempFolderPath, named by
    ''' a GUID with its hyphens removed (32 hex digits). It returns an empty string if the temp root
    ''' is unavailable or the folder cannot be made. With bClear True, every existing subfolder of
    ''' the temp root is deleted first, including ones made by earlier calls, so callers must not
    ''' rely on an older temp folder surviving such a call.
    ''' </summary>
    Shared Function CreateATempFolder(ByVal bClear As Boolean) As String


        ' Create a NEW Temporary Folder as a sub-Folder of EvlavelTempFolderPath (set above)
        ' Typically this will be of the type C:\Users\[User]\AppData\Local\Evlavel\[appname.exe]\TEMP\414179c7d5e14c03bfb41cf560014c12

        Dim sTempFolderPath As String
        Dim s As String
        Dim sNew As String

        ' This may be an empty string. The bClear sweep then throws inside GetDirectories and the
        ' error is caught, and the check before the GUID step returns an empty string.
        sTempFolderPath = EvlavelTempFolderPath

        s = sTempFolderPath

        ' When the temp path lies under AppData\Local, the matching AppData\Roaming\Evlavel\<run
        ' name>\Temp is swept too. All its subfolders are deleted on every call, whatever bClear
        ' says.
        If s.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then

            Dim sLocal As String = s.Substring(s.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)

            s = s.Replace(sLocal, "\Roaming\")
            Try

                'just a precaution, in case there is a lot more data than I realise, but start with the immediate folders under  
                ' as a partial step in the right direction to keeping 'Roaming\Temp' clean
                Dim i As Integer
                Dim c As Integer
                Dim arrFolders() As String
                If System.IO.Directory.Exists(s) Then
                    ' Only subfolders are removed; files lying directly in the Roaming Temp folder
                    ' stay.
                    arrFolders = System.IO.Directory.GetDirectories(s)
                    c = arrFolders.Count
                Else
                    ' ReDim with upper bound -1 gives an empty array, so the loop below runs zero
                    ' times.
                    ReDim arrFolders(-1)
                    c = 0
                End If

                For i = 0 To c - 1
                    sNew = arrFolders(i)

                    Try
                        ' Each folder is cleared inside its own Try, so one failure does not stop
                        ' the rest.
                        ClearFolder(sNew.ToString, True)
                    Catch exx As Exception

                    End Try

                Next

            Catch ex As Exception
            End Try

        End If


        'In case  EvlavelTempFolderPath is big, and predecessors might be hanging around in it.
        ' Try to keep our temp folder clean

        If bClear Then
            Try
                Dim i As Integer
                Dim c As Integer
                Dim arrFolders() As String
                arrFolders = System.IO.Directory.GetDirectories(sTempFolderPath)
                c = arrFolders.Count

                For i = 0 To c - 1
                    sNew = arrFolders(i)

                    Try
                        ' Passing True removes each subfolder itself and not just its contents,
                        ' while the temp root stays.
                        ClearFolder(sNew.ToString, True)
                    Catch exx As Exception

                    End Try

                Next

            Catch ex As Exception
            End Try
        End If


        If String.IsNullOrEmpty(sTempFolderPath) Then Return ""

        sNew = IO.Path.Combine(sTempFolderPath, System.Guid.NewGuid.ToString.Replace("-", ""))

        Try
            IO.Directory.CreateDirectory(sNew)
        Catch ex As Exception
            Return ""
        End Try

        Return sNew

    End Function
    ''' <summary>
    ''' Deletes depth-first: first the files in sPath, then each subfolder by recursion with the
    ''' subfolder removed, then sPath itself only when bDeleteFolderItself is True. A path that does
    ''' not exist returns at once. Every per-item failure is caught, so the method can return with
    ''' items left behind and gives no sign of it.
    ''' </summary>
    Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        If Not IO.Directory.Exists(sPath) Then Exit Sub

        ' The names are copied into a list first, so the deletions below work over a fixed set
        ' instead of a live enumeration of the folder they are changing.
        Dim sFiles = IO.Directory.EnumerateFiles(sPath)

        Dim lFILES As New List(Of String)
        For f = 0 To sFiles.Count - 1
            lFILES.Add(sFiles(f))
        Next


        For f = 0 To lFILES.Count - 1
            Try

                Try
                    ' Attributes are reset to Normal before deletion, and a failure here is
                    ' ignored so the delete is still attempted.
                    GarlaZo.NetworkSecurity.FileSetAttributes(lFILES.Item(f), IO.FileAttributes.Normal)
                Catch ex As Exception

                End Try

                ' DeleteFileHard can throw from its final delete, and the surrounding Try keeps
                ' one locked file from stopping the loop.
                DeleteFileHard(lFILES.Item(f))
            Catch ex As Exception
            End Try

        Next

        Dim sFolders = IO.Directory.EnumerateDirectories(sPath)
        Dim lFolders As New List(Of String)
        For f = 0 To sFolders.Count - 1
            lFolders.Add(sFolders(f))
        Next
        For f = 0 To lFolders.Count - 1
            Try
                ClearFolder(lFolders.Item(f), True)
            Catch ex As Exception
            End Try
        Next

        Try
            If bDeleteFolderItself Then
                ' The recursive delete removes anything the passes above could not, if the system
                ' now allows it; with False, the emptied folder is kept.
                IO.Directory.Delete(sPath, True)
            End If
        Catch ex As Exception
        End Try


    End Sub
    Shared Function HTMLEncode(ByVal sOriginal As String) As String

        ' To encode "&" in Javascript, use HtmlEncode.
        ' To encode "&" in HTML, use HtmlAttributeEncode.

        Dim sRes As String = ""
        Dim sHelpC As String = ""

        If String.IsNullOrEmpty(sOriginal) Then
            Return ""

        End If

        ' CrLf must be replaced before lone Cr and Lf, or a Windows line break would turn into two
        ' markers and two <BR> tags. For example, a, CrLf, b gives a<BR>b.
        sOriginal = sOriginal.Replace(vbCrLf, "**newline**")
        sOriginal = sOriginal.Replace(vbCr, "**newline**")
        sOriginal = sOriginal.Replace(vbLf, "**newline**")
        sOriginal = sOriginal.Replace(ChrW(161), " ")

        ' The marker holds only letters and asterisks, which HtmlEncode leaves unchanged, so it
        ' survives to the next step.
        sOriginal = System.Web.HttpUtility.HtmlEncode(sOriginal)

        ' <BR> is inserted after encoding so its angle brackets are not escaped. A literal
        ' **newline** typed in the input also becomes a tag.
        sOriginal = sOriginal.Replace("**newline**", "<BR>")
        Return sOriginal


    End Function
    ''' <summary>
    ''' Splits search text into terms on spaces, keeping each double-quoted phrase as one term
    ''' without its quotes. For example, red "big car" x gives red, big car and x. Empty or
    ''' all-whitespace input returns Nothing rather than an empty list.
    ''' </summary>
    Shared Function SplitSearchStrings(ByVal sSearchText As String) As List(Of String)

        Dim sArray() As String
        Dim i As Integer
        Dim lSearchStrings As List(Of String) = New List(Of String)

        If String.IsNullOrEmpty(sSearchText) Then
            Return Nothing
        End If
        If sSearchText.Trim = "" Then
            Return Nothing
        End If

        Dim iFirstQuote As Integer = sSearchText.IndexOf("""") ' First quote
        Dim iSecondQuote As Integer
        Dim sStart As String
        Dim sEnd As String
        ' Each pass turns the spaces between one pair of quotes into the ***SP*** marker so the
        ' later split keeps the phrase together. An unpaired last quote ends the loop.
        Do Until iFirstQuote = -1

            iSecondQuote = sSearchText.IndexOf("""", iFirstQuote + 1) ' Second quote
            If iSecondQuote = -1 Then Exit Do
            ' sStart is the text up to and including the opening quote, followed by the phrase
            ' with its spaces marked; sEnd starts at the closing quote.
            sStart = sSearchText.Substring(0, iFirstQuote + 1) & sSearchText.Substring(iFirstQuote + 1, iSecondQuote - iFirstQuote - 1).Replace(" ", "***SP***")
            sEnd = sSearchText.Substring(iSecondQuote)
            ' The marker lengthens the text, so the closing quote now sits at sStart.Length and
            ' the next search starts just past it. For a "b c" d, sStart is a "b***SP***c, and its
            ' length 13 is the new index of the closing quote.
            iSecondQuote = sStart.Length
            sSearchText = sStart & sEnd
            iFirstQuote = sSearchText.IndexOf("""", iSecondQuote + 1)
        Loop
        ' Every quote, paired or not, becomes a space, so quotes act as separators and never
        ' appear in a term.
        sSearchText = sSearchText.Replace("""", " ")

        ' Only the space character separates terms. Tabs stay inside terms, and runs of spaces
        ' give empty items that are skipped below.
        sArray = sSearchText.Split(New Char() {" "c})

        For i = 0 To sArray.Length - 1
            sSearchText = sArray(i)
            If String.IsNullOrEmpty(sSearchText) Then Continue For
            If sSearchText.Trim = "" Then Continue For
            ' The marker turns back into a space; a literal ***SP*** typed in the input also comes
            ' back as a space.
            lSearchStrings.Add(sSearchText.Replace("***SP***", " "))
        Next

        Return lSearchStrings

    End Function
    ''' <summary>
    ''' Returns a string with one character for each UTF-16 character of sOrg, where each character
    ''' outside the allowed set becomes an underscore. For example, a/b:c.txt gives a_b_c.txt. A
    ''' null sOrg throws at the Length read.
    ''' </summary>
    Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String

        '  Allowed Characters    :        a-z A-Z 0-9 # $ @ _  - &  . SPACE   all characters from 140-255 without 151- and 176-185
        '                                            & @ =

        Dim lLen As Integer = sOrg.Length
        Dim i As Integer
        Dim s As String
        Dim bGood As Boolean
        Dim sNew As String = ""

        For i = 1 To lLen

            s = sOrg.Substring(i - 1, 1)

            ' bGood is always True, so each test of the form bGood = (...) is simply the condition
            ' in the brackets.
            bGood = True

            If bGood = (s >= "a" And s <= "z") Then
                sNew = sNew & s
            ElseIf bGood = (s >= "A" And s <= "Z") Then
                sNew = sNew & s
            ElseIf bGood = (s >= "0" And s <= "9") Then
                sNew = sNew & s
            ElseIf bGood = (s = "#") Then
                sNew = sNew & s
            ElseIf bGood = (s = "$") Then
                sNew = sNew & s
            ElseIf bGood = (s = "@") Then
                sNew = sNew & s
            ElseIf bGood = (s = " ") Then
                sNew = sNew & s
            ElseIf bGood = (s = ".") Then
                sNew = sNew & s
            ElseIf bGood = ("'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=").IndexOf(s) > -1 Then
                sNew = sNew & s
            Else
                sNew = sNew & "_"
            End If

        Next
        Return sNew
    End Function
    ''' <summary>
    ''' Returns the current process name cut at its first dot, so a process named My.Tool gives My.
    ''' Both Evlavel folder properties use this name as their per-application level.
    ''' </summary>
    Shared Function GetMyRunName() As String
        Dim sFile As String
        Dim iLoc As Integer

        sFile = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        iLoc = sFile.IndexOf(".")
        If iLoc > -1 Then sFile = sFile.Substring(0, iLoc)

        Return sFile
    End Function
    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stepping into this method. The file is polled with
    ''' TryFileAccess every 50 ms for about one second, its attributes are reset to Normal, and the
    ''' poll repeats. Then GarlaZo.NetworkSecurity.DeleteFileHard is called whether or not a poll
    ''' succeeded, so a file that stays locked costs about two seconds first. An exception from that
    ''' last call reaches the caller.
    ''' </summary>
    <DebuggerHidden()>
    Shared Sub DeleteFileHard(ByVal sFile As String)
        Dim bExists As Boolean = False
        Try
            ' An exception while checking counts as the file being absent, and the method returns
            ' without deleting.
            bExists = GarlaZo.NetworkSecurity.FileExists(sFile)
        Catch ex As Exception
        End Try
        If Not bExists Then Exit Sub

        Dim bOK As Boolean = False
        Dim dtStart = DateTime.Now.Ticks
        ' The loop ends when bOK is True or when at least 1000 ms have passed since dtStart; Ticks
        ' are 100-nanosecond units, converted through TimeSpan.
        Do Until bOK Or (Not TimeSpan.FromTicks(DateTime.Now.Ticks - dtStart).TotalMilliseconds() < 1000)
            bOK = GarlaZo.NetworkSecurity.TryFileAccess(sFile)
            If Not bOK Then
                Threading.Thread.Sleep(50)
            End If
        Loop

        Try
            GarlaZo.NetworkSecurity.FileSetAttributes(sFile, IO.FileAttributes.Normal)
        Catch ex As Exception
        End Try

        bOK = False
        dtStart = DateTime.Now.Ticks
        Do Until bOK Or (Not TimeSpan.FromTicks(DateTime.Now.Ticks - dtStart).TotalMilliseconds() < 1000)
            bOK = GarlaZo.NetworkSecurity.TryFileAccess(sFile)
            If Not bOK Then
                Threading.Thread.Sleep(50)
            End If
        Loop


        GarlaZo.NetworkSecurity.DeleteFileHard(sFile)


    End Sub
End Class
