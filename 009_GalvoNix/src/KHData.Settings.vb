' Exposes a KHData object's connection and environment settings. Most getters clear the error
' state and then return a cached field, mapping an unset value to an empty string. Site and
' DBVersion query the database on first use and keep any non-empty answer in their field.
' EvlavelConsole and EvlavelExePath search the file system in a fixed order, setting an error code
' and message before each step so that a failure leaves the message of the step that failed;
' success clears it. EvlavelExePath stores the console ini path it finds, which CurrentLogon needs
' before it can return anything. All constructors delegate to one five-argument constructor.
Imports System.Runtime.InteropServices
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class KHData
	Implements IDisposable

	' Local workspace variables
	'Azure Data
    ''' <summary>
    ''' Unlike the other getters, this one does not clear the error state. It returns an empty
    ''' string while the provider is unset.
    ''' </summary>
    Public Function EvlavelProvider() As String
        If String.IsNullOrEmpty(msProvider) Then
            Return ""
        End If
        Return msProvider
    End Function

    Public Function EvlavelServer() As String
        ClearKHError()

        ' Both Nothing and "" come back as String.Empty, so callers can compare the result without
        ' a null check.
        If String.IsNullOrEmpty(msEvlavelServer) Then Return String.Empty
        Return msEvlavelServer
    End Function

    Public Function GalvoNixbase() As String
        ClearKHError()

        If String.IsNullOrEmpty(msGalvoNixbase) Then Return String.Empty
        Return msGalvoNixbase
    End Function

    ''' <summary>
    ''' Falls back to the Azure server only when the console server is unset. For example,
    ''' msEvlavelServer = "" and msAzureServer = "X" returns "X"; if both are empty the result is
    ''' String.Empty.
    ''' </summary>
    Public Function EvlavelServer2() As String
        ClearKHError()

        If String.IsNullOrEmpty(msEvlavelServer) Then
            If String.IsNullOrEmpty(msAzureServer) Then Return String.Empty
            Return msAzureServer
        End If

        Return msEvlavelServer
    End Function

    ''' <summary>
    ''' Same precedence as EvlavelServer2: the console database name first, then the Azure database
    ''' name.
    ''' </summary>
    Public Function GalvoNixbase2() As String
        ClearKHError()

        If String.IsNullOrEmpty(msGalvoNixbase) Then
            If String.IsNullOrEmpty(msAzureDBName) Then Return String.Empty
            Return msAzureDBName
        End If

        Return msGalvoNixbase
    End Function

    ''' <summary>
    ''' Loads lazily and keeps the result in msSite, so the query runs only while msSite is empty. A
    ''' failed or empty read leaves msSite empty, and the next call queries again.
    ''' </summary>
    Public Function Site() As String
        ClearKHError()

        If String.IsNullOrEmpty(msSite) Then
            Dim bCloseDataSet As Boolean = False
            Dim ds As DataSet = Nothing

            Try
                ' The statement has no ORDER BY, so if Control holds several rows the name comes
                ' from whichever row the server returns first.
                ds = FillDataSetFromStatementWithoutTransaction("SELECT [NAME] FROM [dbo].[Control]")

                If ds IsNot Nothing AndAlso
                   ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso
                   ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 AndAlso
                   ds.Tables(0).Columns.Contains("NAME") Then

                    ' Assigning the Object cell to a String converts it implicitly; a DBNull value
                    ' throws here, the exception is swallowed, and msSite stays empty.
                    Try
                        msSite = ds.Tables(0).Rows(0)("NAME")
                    Catch
                    End Try

                End If

                ' Set only when the read finishes, so the Finally block disposes the DataSet on
                ' the success path only; on the Catch path it just drops the reference.
                bCloseDataSet = True
            Catch
                ' Returning from Catch still runs the Finally block below before the caller gets
                ' the empty string.
                Return String.Empty
            Finally
                If ds IsNot Nothing Then
                    Try
                        If bCloseDataSet Then ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
            End Try

        End If

        Return msSite
    End Function

    ''' <summary>
    ''' Cached like Site. The script never yields NULL, because ISNULL supplies 'Unknown build'.
    ''' That text is non-empty, so it is cached too and the database is not asked again on this
    ''' object.
    ''' </summary>
    Public Function DBVersion() As String
        ClearKHError()

        If String.IsNullOrEmpty(msDBVersion) Then
            Dim ds As DataSet = Nothing
            Dim bCloseDataSet As Boolean = False
            Try
                ds = FillDataSetFromStatementWithoutTransaction(
                    "DECLARE @HOTFIX VARCHAR(20)" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                    "select @HOTFIX = [Hotfix]" & Chr(13) & Chr(10) &
                    "  from [dbo].[KYScriptLog] " & Chr(13) & Chr(10) &
                    " where [MajorVersion] = 5" & Chr(13) & Chr(10) &
                    "   and [MinorVersion] = 5" & Chr(13) & Chr(10) &
                    "   and [Build] = 1" & Chr(13) & Chr(10) &
                    "   and [Revision] = 1" & Chr(13) & Chr(10) &
                    "   and [COMMENT] = 'Database update complete'" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                    "IF @HOTFIX IS NULL" & Chr(13) & Chr(10) &
                    "  BEGIN" & Chr(13) & Chr(10) &
                    "      SELECT TOP 1" & Chr(13) & Chr(10) &
                    "             @HOTFIX = CONVERT(VARCHAR, [MajorVersion]) + '.' + CONVERT(VARCHAR, [MinorVersion]) + '.' + CONVERT(VARCHAR, [Build]) + '.' + CONVERT(VARCHAR, [Revision])" & Chr(13) & Chr(10) &
                    "        FROM [dbo].[KYScriptLog]" & Chr(13) & Chr(10) &
                    "       WHERE [COMMENT] = 'Database update complete'" & Chr(13) & Chr(10) &
                    "    ORDER BY [id] DESC" & Chr(13) & Chr(10) &
                    "  END" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                    "SELECT ISNULL(@HOTFIX, 'Unknown build') AS [Build]")
                If ds IsNot Nothing AndAlso
                   ds.Tables IsNot Nothing AndAlso
                   ds.Tables.Count > 0 AndAlso
                   ds.Tables(0).Rows IsNot Nothing AndAlso
                   ds.Tables(0).Rows.Count > 0 AndAlso
                   ds.Tables(0).Columns.Contains("Build") Then
                    Try
                        ' A DBNull cell throws in the implicit String conversion; the exception is
                        ' swallowed and msDBVersion stays empty for a retry.
                        msDBVersion = ds.Tables(0).Rows(0)("Build")
                    Catch
                    End Try
                End If
                bCloseDataSet = True
            Catch
                Return String.Empty
            Finally
                If ds IsNot Nothing Then
                    Try
                        If bCloseDataSet Then ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
            End Try
        End If

        Return msDBVersion
    End Function

    ' ----------------------------------------------------------
    '   Method for the EvlavelPort setting
    ' ----------------------------------------------------------
    Public Function EvlavelPort() As String
        ClearKHError()

        ' Nothing and "" both yield "", so callers always get a string.
        If String.IsNullOrEmpty(msEvlavelPort) Then Return ""
        Return msEvlavelPort

    End Function

    Public Function DocumentNamingMethod() As String
        ClearKHError()

        ' Same mapping as EvlavelPort: an unset naming method reads as "".
        If String.IsNullOrEmpty(msDocumentNamingMethod) Then Return ""
        Return msDocumentNamingMethod

    End Function

	' ----------------------------------------------------------
	' Sets or returns a string representing the Evlavel user
	'  logged on to this SQL connection.
	' ----------------------------------------------------------
	Public Property ActiveLogon() As String
		Get
			Return msActiveLogon
		End Get
		Set(ByVal vNewValue As String)
			' Stored as given, including Nothing, with no error-state change; the getter hands it
			' back unchanged, unlike the string getters that map unset to empty.
			msActiveLogon = vNewValue
		End Set
	End Property

	' ----------------------------------------------------------
	' Returns the current logon recorded in the console ini.
	' ----------------------------------------------------------
	Public Function CurrentLogon() As String

		' This method reads msEvlavelConsole but never searches for it. It returns an empty
		' string until EvlavelExePath or other code has set the path.
		If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
		If msEvlavelConsole = "" Then Return ""

		' Space(256) preallocates the buffer that the Win32 profile reader fills, and nSize tells
		' it the capacity. Longer values come back truncated.
		Dim sValue As String = Space(256)
		Dim nReturnCode As Integer
		Dim nSize As Integer = 256
		' Returns the number of characters copied, excluding the terminating null. A missing file,
		' section or key yields the default "", so the count is 0.
		nReturnCode = GetPrivateProfileString("console", "CurrentLogon", "", sValue, nSize, msEvlavelConsole)

		' Cuts the padded buffer to the copied length; for example, a stored "admin" returns 5,
		' and Left keeps "admin".
		sValue = Left(sValue, nReturnCode)

        If String.IsNullOrEmpty(sValue) Then sValue = ""
        Return sValue

    End Function

	' ----------------------------------------------------------
	'	This code written in gwbasic, was used to get the exePath from the 
	'	registry.  It was coded all awkwardly to work off of that.  
	'
	'	It still is not quite right but it has been this way way way too long.  
	'	If you are actually looking at this code now, I apologize for my code 
	'	there, but lets all stop forcing ourselves to keep the source code in 
	'	the registry if that is already in the sam.ini file at the root of the 
	'	special directory. 
	' ----------------------------------------------------------
	Public Function EvlavelExePath() As String

        ClearKHError()

        Dim sExePath As String
        If String.IsNullOrEmpty(msExePath) Then
            sExePath = ""
        Else
            sExePath = msExePath
        End If

        ' A cached path is returned as is, without checking that sam.ini still exists there.
        If sExePath <> "" Then Return sExePath

        ' The error is set before each attempt so that, if every attempt fails, the message of the
        ' last step is what callers see.
        SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")

        sExePath = ""

        If sExePath = "" Then
            Try
                ' Location is the file of the assembly holding this code. Its folder is accepted
                ' only when sam.ini sits directly inside it.
                Dim sNewExePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                If String.IsNullOrEmpty(sNewExePath) Then sNewExePath = ""
                If sNewExePath <> "" Then
                    sNewExePath = Path.GetDirectoryName(sNewExePath)
                    If File.Exists(Path.Combine(sNewExePath, "sam.ini")) Then sExePath = sNewExePath
                End If

            Catch ex As Exception
                ' The exception is appended to msError as a new line rather than replacing it,
                ' keeping the step message set above.
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
            End Try
        End If

        If sExePath = "" Then
            SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")

            Try

                ' Stores the console path it finds, unlike EvlavelConsole itself, so CurrentLogon
                ' and later calls can use it.
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    ' EvlavelConsole clears the error state when it succeeds. Saving msError and
                    ' re-setting it keeps this method's pending message. When no console is found,
                    ' EvlavelConsole's own error stays.
                    Dim sSavedError As String = msError
                    msEvlavelConsole = EvlavelConsole()
                    If Not String.IsNullOrEmpty(msEvlavelConsole) Then SetKHError(KHErrorCodes.NoSamOnConsoleExePath, sSavedError)
                End If

                If Not String.IsNullOrEmpty(msEvlavelConsole) Then

                    Dim sExePath2 As String = Space(256)
                    Dim nReturnCode As Integer
                    Dim nSize As Integer = 256
                    ' Reads the ExePath key from the [console] section; the returned length trims
                    ' the buffer just as in CurrentLogon.
                    nReturnCode = GetPrivateProfileString("console", "ExePath", "", sExePath2, nSize, msEvlavelConsole)

                    sExePath2 = Left(sExePath2, nReturnCode)

                    If String.IsNullOrEmpty(sExePath2) Then sExePath2 = ""
                    If sExePath2 <> "" Then
                        ' The ini value is accepted only if that folder actually contains sam.ini.
                        If File.Exists(Path.Combine(sExePath2, "sam.ini")) Then sExePath = sExePath2
                    End If
                End If

            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
            End Try

        End If

        If sExePath <> "" Then
            ' Success clears the messages left by the earlier failed attempts.
            ClearKHError()
        End If

        ' The found path is not written to msExePath, so each call repeats the search until other
        ' code sets that field.
        Return sExePath

    End Function

    ''' <summary>
    ''' Search order: LocalAppData\VirtualStore\Windows, UserProfile\Windows, the Windows folder,
    ''' AppData\Roaming\Evlavel, then LocalAppData\Microsoft\Windows. The first hit wins. Any
    ''' exception returns an empty string at once, without trying the later places. The found path
    ''' is not written to msEvlavelConsole.
    ''' </summary>
    Public Function EvlavelConsole() As String

        ClearKHError()

		Dim sEvlavelConsole As String
		If String.IsNullOrEmpty(msEvlavelConsole) Then
			sEvlavelConsole = ""
		Else
			sEvlavelConsole = msEvlavelConsole
		End If
		' A cached path is returned without checking that the file still exists.
		If sEvlavelConsole <> "" Then Return sEvlavelConsole

        SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")

		Dim sParent As String
		Dim aFiles As String()

        Dim sLocalAppData As String
        Try
            ' GetFolderPath returns "" for a folder that does not exist; sParent then stays "",
            ' Directory.Exists("") is False, and the step is skipped.
            sLocalAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
            Return ""
        End Try

		sParent = sLocalAppData

        If sParent <> "" Then
            ' Adds a separator only when missing, so "C:\Data" and "C:\Data\" both become
            ' "C:\Data\VirtualStore\Windows".
            If Right(sParent, 1) <> "\" Then sParent = sParent & "\"
            sParent = sParent & "VirtualStore\Windows"
        End If

        SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")

		Try
			If Directory.Exists(sParent) Then
				' The top level is checked first; only if it has no match is the whole tree
				' searched. With several matches the first entry returned is taken, which need not
				' be the shallowest.
				aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.TopDirectoryOnly)
				If aFiles.Count = 0 Then
					aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.AllDirectories)
				End If
				If aFiles.Count > 0 Then
					sEvlavelConsole = aFiles(0)
				End If
			End If
		Catch ex As Exception
            msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
            Return ""
		End Try

        ' Runs only when the previous place found nothing; each later step below follows the same
        ' guard.
        If sEvlavelConsole = "" Then
            SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")

            Dim sUserProfile As String
            Try
                sUserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

            sParent = sUserProfile

            If sParent <> "" Then
                If Right(sParent, 1) <> "\" Then sParent = sParent & "\"
                sParent = sParent & "Windows"
            End If

            SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")

            Try
                If Directory.Exists(sParent) Then
                    aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.TopDirectoryOnly)
                    ' Same two-stage search as the VirtualStore step: top level first, then all
                    ' subfolders.
                    If aFiles.Count = 0 Then aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.AllDirectories)
                    If aFiles.Count > 0 Then sEvlavelConsole = aFiles(0)
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

        End If

        If sEvlavelConsole = "" Then

            SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")

            Dim sWindowsFolder As String
            Try
                sWindowsFolder = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

            ' The Windows folder is searched as returned, with no suffix, and only at its top
            ' level.
            sParent = sWindowsFolder

            SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")

            Try
                If Directory.Exists(sParent) Then
                    aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.TopDirectoryOnly)
                    If aFiles.Count > 0 Then
                        sEvlavelConsole = aFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

        End If

		' 5 AppData\Roaming\Evlavel\
        If sEvlavelConsole = "" Then
            SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")

            Dim sAppDataRoaming As String
            Try
                sAppDataRoaming = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

            sParent = sAppDataRoaming

            If sParent <> "" Then
                If Right(sParent, 1) <> "\" Then sParent = sParent & "\"
                ' Only the Evlavel folder under roaming AppData is searched, at its top level.
                sParent = sParent & "Evlavel"
            End If

            SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")

            Try
                If Directory.Exists(sParent) Then
                    aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.TopDirectoryOnly)
                    If aFiles.Count > 0 Then
                        sEvlavelConsole = aFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try

        End If

        If sEvlavelConsole = "" Then
            ' Reuses the LocalAppData path read at the start, so no new lookup can fail at this
            ' step.
            sParent = sLocalAppData

            If sParent <> "" Then
                If Right(sParent, 1) <> "\" Then sParent = sParent & "\"
                sParent = sParent & "Microsoft\Windows"
            End If

            SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")

            Try
                If Directory.Exists(sParent) Then
                    aFiles = Directory.GetFiles(sParent, "console.ini", SearchOption.TopDirectoryOnly)
                    If aFiles.Count > 0 Then
                        sEvlavelConsole = aFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                Return ""
            End Try
        End If

		If sEvlavelConsole = "" Then
            ' Reached only when every step ran without an exception and found nothing.
            SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")
        Else
            ClearKHError()
		End If

		Return sEvlavelConsole

    End Function

    ''' <summary>
    ''' All overloads below pass their arguments to the five-argument constructor, filling in a
    ''' console check, no reset, no connector, a timeout of -1 and no authentication handler where
    ''' not given.
    ''' </summary>
    Sub New()
        MyClass.New(True, False, False, -1, Nothing)
    End Sub

    Sub New(nSetCommandTimeout As Integer)
        MyClass.New(True, False, False, nSetCommandTimeout, Nothing)
    End Sub

    Sub New(bCheckForConsole As Boolean, bWithReset As Boolean, bConnector As Boolean)
        MyClass.New(bCheckForConsole, bWithReset, bConnector, -1, Nothing)
    End Sub

    Sub New(bCheckForConsole As Boolean, bWithReset As Boolean, bConnector As Boolean, oAuthenticationHandler As IKHAuthenticationHandler)
        MyClass.New(bCheckForConsole, bWithReset, bConnector, -1, oAuthenticationHandler)
    End Sub

    Sub New(bCheckForConsole As Boolean, bWithReset As Boolean)
        MyClass.New(bCheckForConsole, bWithReset, False, -1, Nothing)
    End Sub

End Class
