' Checks whether a file exists while an impersonation object built from the path is active, and
' reads per-file values from stored procedures keyed by a track reference. Both FileExists
' overloads follow the same order: reject blank or about:blank input, start impersonation, build a
' FileInfo, refresh it, read Exists, then dispose the impersonation object before each later
' return. Exceptions become False rather than propagating, and the second overload also reports a
' message through its ByRef argument. FileMustBeReadOnly and FileUNCInfo each get a data object,
' run one stored procedure, read a column of the first row, and dispose the data set and data
' object.
Imports System.IO
Imports System.Data.OleDb
Imports GalvoNix

Partial Public Class NetworkSecurity

#Region " Folders "
	Public Shared Function FileExists(sPath As String) As Boolean
		Dim sErrorString As String = String.Empty

		' These returns come before the impersonation object exists, so nothing needs disposing
		' yet.
		If String.IsNullOrEmpty(sPath) = True Then Return False
		If sPath = "about:blank" Then Return False

		' From here on, every return must first dispose oIn, which is why each exit path repeats
		' the same disposal block.
		Dim oIn As New ImpersonationClass(sPath)
		oIn.StartImpersonation()

		If String.IsNullOrEmpty(sPath) = True Then
			Try
				LogError(New Exception("No path specified"), String.Empty)
			Catch
			End Try
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End If

		Dim oInfo As FileInfo = Nothing
		Dim blnExists As Boolean

		Try
			If sPath.IndexOf("https://", 0, StringComparison.InvariantCultureIgnoreCase) = 0 OrElse
				sPath.IndexOf("http://", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
				Return False
			End If

			Try
				If sPath.IndexOf("file://", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
					Dim oURI As New Uri(sPath)
					sPath = oURI.LocalPath
				End If
				' A path containing a carriage return or line feed leaves oInfo as Nothing, which
				' the check after the Try turns into False.
				If sPath.IndexOf(vbCr) < 0 AndAlso sPath.IndexOf(vbLf) < 0 Then
					oInfo = New FileInfo(sPath)
				End If
			Catch
				' If building the FileInfo threw, the path is retried as a URI; if that also
				' fails, oInfo stays Nothing and the result is False without logging.
				Try
					Dim oURI As New Uri(sPath)
					sPath = oURI.LocalPath
					oInfo = New FileInfo(sPath)
				Catch ex2 As Exception
				End Try
			End Try
		Catch ex As Exception
			Try
				' Logging is itself guarded, with a retry that drops the path text, so a failing
				' logger cannot stop the disposal and the False result.
				LogError(ex, "FileExists, New FileInfo: " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		If oInfo Is Nothing Then
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End If

		Try
			' Refresh reloads the file's state so Exists reflects the disk now rather than a
			' cached value.
			oInfo.Refresh()
		Catch ex As Exception
			Try
				LogError(ex, "FileExists, oInfo.Refresh: " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		blnExists = False

		Try
			blnExists = oInfo.Exists
		Catch ex As Exception
			Try
				LogError(ex, "FileExists: oInfo.Exists - " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		If oIn IsNot Nothing Then
			Try
				oIn.Dispose()
			Catch
			End Try
			oIn = Nothing

		End If

		oInfo = Nothing

		Return blnExists

	End Function

	''' <summary>
	''' The path goes straight to FileInfo, with no URL handling. ErrorString is cleared first, so
	''' False with an empty ErrorString means either blank input or a file that was simply not
	''' found.
	''' </summary>
	Public Shared Function FileExists(sPath As String,
								ByRef ErrorString As String) As Boolean
		ErrorString = String.Empty

		If String.IsNullOrEmpty(sPath) = True Then Return False
		If sPath = "about:blank" Then Return False

		Dim oIn As New ImpersonationClass(sPath)
		oIn.StartImpersonation()

		If String.IsNullOrEmpty(sPath) = True Then
			Try
				LogError(New Exception("No path specified"), String.Empty)
			Catch
			End Try
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End If

		Dim oInfo As FileInfo
		Dim blnExists As Boolean

		Try
			oInfo = New FileInfo(sPath)
		Catch ex As Exception
			Try
				LogError(ex, "FileExists With Attempts, New FileInfo: " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			' Each failure stage sets its own prefix followed by the exception message, letting
			' callers tell the stages apart.
			ErrorString = "Error trying to get File Info: " + ex.Message
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		Try
			oInfo.Refresh()
		Catch ex As Exception
			Try
				LogError(ex, "FileExists with retry: " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			ErrorString = "Error refreshing File Info: " & ex.Message
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		blnExists = False

		Try
			blnExists = oInfo.Exists
		Catch ex As Exception
			Try
				LogError(ex, "FileExists with Retry - " + sPath)
			Catch
				Try
					LogError(ex, String.Empty)
				Catch
				End Try
			End Try
			ErrorString = "Error trying to establish file existence: " + ex.Message
			If oIn IsNot Nothing Then
				Try
					oIn.Dispose()
				Catch
				End Try
				oIn = Nothing
			End If

			Return False
		End Try

		If oIn IsNot Nothing Then
			Try
				oIn.Dispose()
			Catch
			End Try
			oIn = Nothing
		End If

		oInfo = Nothing

		Return blnExists

	End Function

	''' <summary>
	''' True only when the first row's ReadOnly column converts to True. No data set, no tables, no
	''' rows, or any exception, such as CBool failing on a null column value, give False.
	''' </summary>
	Public Shared Function FileMustBeReadOnly(nTrackReference As Integer) As Boolean
		Dim oData As KHData = Nothing
		Dim oDS As DataSet = Nothing
		Try
			oData = GetKHD()
			Dim oTRP As New OleDbParameter("TrackReference", OleDbType.Integer)
			oTRP.Value = nTrackReference
			Dim oPs() As OleDbParameter = {oTRP}
			oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPFileIsReadOnly]", oPs)

			If oDS Is Nothing Then Return False
			If oDS.Tables Is Nothing Then Return False
			If oDS.Tables.Count = 0 Then Return False
			If oDS.Tables(0).Rows Is Nothing Then Return False
			If oDS.Tables(0).Rows.Count = 0 Then Return False

			If CBool(oDS.Tables(0).Rows(0)("ReadOnly")) = True Then
				Return True
			Else
				Return False
			End If

		Catch
			Return False
		Finally
			' The Finally block runs after the Return statements inside the Try too, so the data
			' set and data object are disposed on every outcome.
			If Not oDS Is Nothing Then
				Try
					oDS.Dispose()
				Catch
				End Try
				oDS = Nothing
			End If
			If Not oData Is Nothing Then
				Try
					oData.Dispose()
				Catch
				End Try
				oData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Returns the trimmed FilePath of the first row for this track reference and version, or an
	''' empty string when the data object cannot be obtained, the procedure throws, or no row comes
	''' back.
	''' </summary>
	Public Shared Function FileUNCInfo(nTrackReference As Integer,
								nVersion As Integer) As String

		Dim oData As KHData = Nothing

		Try
			oData = GetKHD()
		Catch

		End Try

		If oData Is Nothing Then Return String.Empty

		Dim sFullPath As String = String.Empty

		Dim oTRP As New OleDbParameter("TrackReference", OleDbType.Integer)
		oTRP.Value = nTrackReference
		Dim oAzureVersion As New OleDbParameter("Version", OleDbType.Integer)
		oAzureVersion.Value = nVersion
		Dim oPs() As OleDbParameter = {oTRP, oAzureVersion}
		Dim oDS As DataSet = Nothing
		Try
			oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oPs, False)
		Catch
		End Try

		If oDS IsNot Nothing Then
			If oDS.Tables IsNot Nothing Then
				If oDS.Tables.Count > 0 Then
					If oDS.Tables(0).Rows IsNot Nothing Then
						If oDS.Tables(0).Rows.Count > 0 Then
							' A null FilePath value converts to an empty string, the same result
							' as finding no row.
							sFullPath = oDS.Tables(0).Rows(0)("FilePath").ToString.Trim
						End If
					End If
				End If
			End If
			Try
				oDS.Dispose()
			Catch
			End Try

			oDS = Nothing
		End If


		' The data object is disposed whether or not the query produced a path.
		Try
			oData.Dispose()
		Catch
		End Try

		oData = Nothing

		Return sFullPath

	End Function

#End Region

End Class
