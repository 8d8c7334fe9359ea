' Drives an Azure sign-in dialog and turns its result into connection details for the caller.
' AzureAuthentication shows the dialog and keeps it in the shared moAuth while it is open. It
' stores the encrypted token, connection string and email address as the roaming values "RP", "RQ"
' and "RR", and splits the connection string into the server, port, database, user and password
' outputs. It then runs setKHAccess.exe with those credentials. Reauthorize uses the master and
' provider saved by the last AzureAuthentication call to close an open dialog and sign in again,
' while CheckAccess reads the token back from the dialog class or from the stored "RP" value.
Imports Microsoft.Win32
Public Class AzureAuthentication
	Private Shared msReAuthMaster As String
	Private Shared msReAuthProvider As String
	''' <summary>
	''' Holds the dialog only while AzureAuthentication is showing it; Nothing means no sign-in is
	''' in progress, which both Reauthorize and the guard in AzureAuthentication test.
	''' </summary>
	Private Shared moAuth As Evlavel365Authentication
	''' <summary>
	''' Set when the user cancels the dialog; nothing in this class resets it.
	''' </summary>
	Public Shared bCancelled As Boolean = False
	Private Shared mbIsAzure As Boolean = False
	Public Shared ReadOnly Property IsAzure As Boolean
		Get
			Return mbIsAzure
		End Get
	End Property

	Public Shared Event CatastrophicFailure()

	Friend Shared Sub RaiseCatastrophicFailure()
		RaiseEvent CatastrophicFailure()
	End Sub

	Public Shared Event MustEnd()

	Friend Shared Sub RaiseMustEnd()
		RaiseEvent MustEnd()
	End Sub

	Public Shared Function Reauthorize() As Boolean
		Dim sServer As String = String.Empty
		Dim sPort As String = String.Empty
		Dim sDatabase As String = String.Empty
		Dim sUserName As String = String.Empty
		Dim sPassword As String = String.Empty
		Dim sEMailAddress As String = String.Empty

		' Acts only when a dialog is open; otherwise it returns True without signing in.
		If moAuth IsNot Nothing Then
			Try
				moAuth.Close()
			Catch ex As Exception

			End Try
			Try
				' Clearing the dialog lets AzureAuthentication pass its guard and show a new
				' sign-in. The values it parses are discarded here.
				moAuth = Nothing
			Catch ex As Exception

			End Try
			AzureAuthentication(msReAuthMaster, msReAuthProvider, sServer, sPort, sDatabase, sUserName, sPassword, sEMailAddress)
		End If
		Return True
	End Function

	Public Shared Function CheckAccess() As Boolean
		Dim sToken As String = String.Empty
		Try
			sToken = Evlavel365Authentication.EvlavelAccessToken
		Catch ex As Exception

		End Try
		Dim oAppKey As Microsoft.Win32.RegistryKey = Nothing
		If String.IsNullOrEmpty(sToken) Then
			Try
				oAppKey = RegCode.GetAppRegistryKey()
				sToken = Evlavel365Authentication.GetRoamingValue("RP", String.Empty)
				If Not String.IsNullOrEmpty(sToken) Then
					sToken = Encryption.Decrypt(sToken)
					' The stored value is the token, then the marker, then an 8-digit yyyyMMdd
					' date, so removing the marker's length plus 8 characters leaves the token.
					sToken = sToken.Substring(0, sToken.Length - ("rpaz_nfx_bo0?".Length + 8))
				End If
			Catch ex As Exception
				sToken = String.Empty
			Finally
				If oAppKey IsNot Nothing Then
					Try
						oAppKey.Dispose()
					Catch ex As Exception

					End Try
					oAppKey = Nothing
				End If
			End Try
		End If
		Return True
	End Function

	Public Shared Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
		' The master and provider are saved before the guard, so a later Reauthorize reuses the
		' latest values even when this call exits early.
		mbIsAzure = True
		msReAuthMaster = sAzureMaster
		msReAuthProvider = sAzureProvider
		' A second call while a dialog is open returns at once and leaves every ByRef output
		' unchanged.
		If moAuth IsNot Nothing Then Exit Sub
		Dim oAuth As New Evlavel365Authentication(sAzureMaster)
		moAuth = oAuth
		oAuth.ShowDialog()
		' Reauthorize closed this dialog and ran a sign-in of its own, so this call leaves the outputs
		' untouched and cancels nothing.
		If moAuth IsNot oAuth Then Exit Sub
		' On cancel, MustEnd is raised and moAuth is cleared, so a later call can show the dialog
		' again.
		If oAuth.Cancelled Then
			bCancelled = True
			GalvoNix.KHData.CancelAzureLogin()
			RaiseMustEnd()
			moAuth = Nothing
			Return
		End If
		Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
		If oAppKey IsNot Nothing Then oAppKey.Dispose()
		' The marker and date appended here are what CheckAccess strips after decrypting.
		Dim sValue As String = Encryption.Encrypt(oAuth.AccessToken & "rpaz_nfx_bo0?" & Format(Date.Now, "yyyyMMdd"))
		Evlavel365Authentication.SetRoamingValue("RP", sValue)
		Dim sConnection As String = String.Empty
		sConnection = oAuth.ConnectionString.Trim
		sValue = Encryption.Encrypt(sConnection)
		Evlavel365Authentication.SetRoamingValue("RQ", sValue)
		' Pieces are matched by lower-cased prefix, so "Server=tcp:host,1433" gives server "host"
		' and port ",1433" with the comma kept; "Initial Catalog" or "Database" sets the database,
		' and "User ID" sets the user name.
		For Each sPiece As String In sConnection.Split(";"c)
			Dim sPieceValue As String = String.Empty
			If sPiece.ToLower.IndexOf("server") = 0 Then
				Try
					sPieceValue = sPiece.Substring(sPiece.IndexOf("=") + 1).Trim
				Catch ex As Exception

				End Try
				If Not String.IsNullOrEmpty(sPieceValue) Then
					If sPieceValue.ToLower.IndexOf("tcp:") = 0 Then
						sPieceValue = sPieceValue.Substring(4)
					End If
					If sPieceValue.LastIndexOf(",") > -1 Then
						sAzurePort = sPieceValue.Substring(sPieceValue.LastIndexOf(","))
						sAzureServer = sPieceValue.Substring(0, sPieceValue.LastIndexOf(","))
					Else
						sAzurePort = String.Empty
						sAzureServer = sPieceValue
					End If
				End If
			ElseIf sPiece.ToLower.IndexOf("initial catalog") = 0 Or sPiece.ToLower.IndexOf("database") = 0 Then
				Try
					sPieceValue = sPiece.Substring(sPiece.IndexOf("=") + 1).Trim
				Catch ex As Exception

				End Try
				If Not String.IsNullOrEmpty(sPieceValue) Then
					sAzureDatabase = sPieceValue
				End If
			ElseIf sPiece.ToLower.IndexOf("user") = 0 Then
				Try
					sPieceValue = sPiece.Substring(sPiece.IndexOf("=") + 1).Trim
				Catch ex As Exception

				End Try
				If Not String.IsNullOrEmpty(sPieceValue) Then
					sAzureUsername = sPieceValue
				End If
			ElseIf sPiece.ToLower.IndexOf("password") > -1 Or sPiece.ToLower.IndexOf("pwd") > -1 Then
				Try
					sPieceValue = sPiece.Substring(sPiece.IndexOf("=") + 1).Trim
				Catch ex As Exception

				End Try
				If Not String.IsNullOrEmpty(sPieceValue) Then
					sAzurePassword = sPieceValue
				End If
			End If
		Next
		Dim sProgram As String = String.Empty
		Try
			' The tool is looked for beside this assembly first, then under the common application
			' data folder; if neither exists, or any step throws, it is skipped silently.
			sProgram = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "setKHAccess.exe")
			If Not IO.File.Exists(sProgram) Then
				sProgram = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evlavel", "ExePath", "setKHAccess.exe")
			End If
			If IO.File.Exists(sProgram) Then
				Dim oPSI As New ProcessStartInfo
				oPSI.FileName = sProgram
				oPSI.Arguments = "reset=1 user=" & QuoteArgument(sAzureUsername) & " password=" & QuoteArgument(sAzurePassword)
				Try
					System.Diagnostics.Process.Start(oPSI).WaitForExit()
				Catch ex As Exception

				End Try

			End If
		Catch ex As Exception

		End Try

		sAzureEmailAddress = oAuth.EmailAddress
		sValue = Encryption.Encrypt(sAzureEmailAddress)
		Evlavel365Authentication.SetRoamingValue("RR", sValue)

		' Clearing moAuth lets the next call show a new dialog.
		moAuth = Nothing
	End Sub

	''' <summary>
	''' Wraps a value in double quotes for a Windows command line: a run of backslashes is doubled
	''' and escaped before a quote, doubled before the closing quote, and left as is elsewhere. For
	''' example, a\"b becomes "a\\\"b" and c:\ becomes "c:\\", while Nothing becomes an empty pair
	''' of quotes.
	''' </summary>
	Private Shared Function QuoteArgument(ByVal sValue As String) As String
		Dim oBuilder As New System.Text.StringBuilder
		Dim iSlashes As Integer = 0
		oBuilder.Append(Chr(34))
		For Each [cChar] As Char In If(sValue, String.Empty)
			If [cChar] = "\"c Then
				iSlashes += 1
			ElseIf [cChar] = Chr(34) Then
				oBuilder.Append("\"c, iSlashes * 2 + 1)
				oBuilder.Append([cChar])
				iSlashes = 0
			Else
				oBuilder.Append("\"c, iSlashes)
				oBuilder.Append([cChar])
				iSlashes = 0
			End If
		Next
		oBuilder.Append("\"c, iSlashes * 2)
		oBuilder.Append(Chr(34))
		Return oBuilder.ToString
	End Function

End Class
