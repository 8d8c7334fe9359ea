Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports IxdeNia.Globals
Imports IxdeNia.UIHelperFunctions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.IO

Partial Public Class AddinModule
	Inherits AddinExpress.MSO.ADXAddinModule

	'the object reference to our CaseDoc class


	'Don't Save in Azure Storage folder - make a copy of the doc first and save it
	Private Sub AdxRibbonCommandFileSafe_OnAction(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean, ByVal e As AddinExpress.MSO.ADXCancelEventArgs)
		' True lets Office's own save run. False means the add-in saves through moCaseDoc and the
		' built-in save is cancelled at the end.
		Dim bDoSave As Boolean = False
		' Set when the file lies in the SCWP folder. Such a file is copied to a temp folder and
		' then saved by the add-in.
		Dim bAzureDoc As Boolean = False
		Dim sFilename As String = String.Empty
		Dim sAppName As String = String.Empty
		Dim sSDFolder As String = SCWPFolder()
		Dim sDirectory As String

		' If the host's active document cannot be read, sFilename and sAppName stay empty.
		If TypeOf (Me.HostApplication) Is Word.Application Then
			Try
				sFilename = DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application)).ActiveDocument, Microsoft.Office.Interop.Word._Document).FullName
				sAppName = "WINWORD"
			Catch ex As Exception
			End Try
		ElseIf TypeOf (Me.HostApplication) Is Excel.Application Then
			Try
				sFilename = DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application)).ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).FullName
				sAppName = "EXCEL"
			Catch ex As Exception
			End Try
		ElseIf TypeOf (Me.HostApplication) Is PowerPoint.Application Then
			Try
				sFilename = DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).FullName
				sAppName = "POWERPOINT"
			Catch ex As Exception
			End Try
		End If

		' This is a case-insensitive prefix test. The length guard keeps Substring from throwing
		' on a path shorter than the folder.
		If sFilename.Length >= sSDFolder.Length AndAlso sFilename.Substring(0, sSDFolder.Length).ToLower = sSDFolder.ToLower Then
			bAzureDoc = True
		End If

		sDirectory = String.Empty

		' A path without a folder part, or one GetDirectoryName rejects, leaves sDirectory empty
		' and sends the document to the built-in save.
		Try
			sDirectory = System.IO.Path.GetDirectoryName(sFilename)
		Catch exdir As Exception
			sDirectory = String.Empty
		End Try

		If String.IsNullOrEmpty(sDirectory) Then
			bDoSave = True
		Else
			' UNC paths use the built-in save. A drive path does too unless it starts with
			' LocalApplicationData, contains \Evlavel\ (case-sensitive) and contains \<app>\,
			' \AzurePrecedents\ or \MoveActionTemp\. For example, in Word,
			' <LocalApplicationData>\Evlavel\WINWORD\a.docx keeps bDoSave False. A directory of
			' neither form also keeps it False.
			If sFilename.IndexOf("\\") = 0 Then
				'is a network document
				bDoSave = True

			ElseIf sFilename.IndexOf(":\") >= 0 Then
				' IndexOf must return 0, so the folder has to be a case-insensitive prefix, not
				' just appear somewhere in the path.
				If sFilename.IndexOf(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
					bDoSave = True
				ElseIf sFilename.IndexOf("\Evlavel\") < 0 Then
					bDoSave = True
				ElseIf sFilename.IndexOf("\" & sAppName & "\") < 0 _
					AndAlso sFilename.IndexOf("\AzurePrecedents\") < 0 _
					AndAlso sFilename.IndexOf("\MoveActionTemp\") < 0 Then
					bDoSave = True
				End If
			End If
		End If

		' Add-in saves and SCWP files first need authentication and a valid connection. Failing
		' either check cancels the built-in save and stops.
		If Not (bDoSave = True) Or bAzureDoc Then
			Dim bContinue As Boolean = False

			CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bContinue)

			If Not bContinue Then
				e.Cancel = True
				Exit Sub
			End If

			If Not CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
				e.Cancel = True
				Exit Sub
			End If

		Else
			' For a built-in save the CaseDoc is still created on first use. TryCast leaves the
			' references for the other host types Nothing.
			If (moCaseDoc Is Nothing) Then
				Try
					moCaseDoc = New KHCaseDocs.CaseDoc 'our class which will take care of all the interaction with MS products
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
				End Try

				Try
					moCaseDoc.moWordApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application)
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
				End Try
				Try
					moCaseDoc.moExcelApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application)
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
				End Try
				Try
					moCaseDoc.moPowerPointApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
				End Try
			End If
		End If

		' The SCWP document is saved as a new file named by GetUnversionedFilename, in its own
		' 32-character GUID folder under LocalApplicationData\Evlavel\<app>\Temp. The open
		' document then refers to that copy, and bDoSave becomes False. Any error is shown and
		' cancels the save.
		If bAzureDoc Then
			Dim sNewDir As String
			If TypeOf (Me.HostApplication) Is Word.Application Then
				Try
					sNewDir = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppName, "Temp", System.Guid.NewGuid.ToString.Replace("-", ""))

					Try
						' A failure here is ignored. If the folder is missing, SaveAs throws and
						' the outer handler cancels.
						System.IO.Directory.CreateDirectory(sNewDir)
					Catch

					End Try

					sNewDir = System.IO.Path.Combine(sNewDir, KHCaseDocs.CaseDoc.GetUnversionedFilename(sFilename))

					DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application)).ActiveDocument, Microsoft.Office.Interop.Word._Document).SaveAs2(sNewDir)
					sFilename = sNewDir
					bDoSave = False
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
					e.Cancel = True
					Exit Sub
				End Try
			ElseIf TypeOf (Me.HostApplication) Is Excel.Application Then
				Try
					sNewDir = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppName, "Temp", System.Guid.NewGuid.ToString.Replace("-", ""))

					Try
						System.IO.Directory.CreateDirectory(sNewDir)
					Catch

					End Try

					sNewDir = System.IO.Path.Combine(sNewDir, KHCaseDocs.CaseDoc.GetUnversionedFilename(sFilename))
					DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application)).ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).SaveAs(sNewDir)
					sFilename = sNewDir
					bDoSave = False
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
					e.Cancel = True
					Exit Sub
				End Try
			ElseIf TypeOf (Me.HostApplication) Is PowerPoint.Application Then
				Try
					sNewDir = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppName, "Temp", System.Guid.NewGuid.ToString.Replace("-", ""))

					Try
						System.IO.Directory.CreateDirectory(sNewDir)
					Catch

					End Try

					sNewDir = System.IO.Path.Combine(sNewDir, KHCaseDocs.CaseDoc.GetUnversionedFilename(sFilename))

					' PowerPoint's SaveAs is given ppSaveAsDefault as the file type.
					DirectCast((DirectCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).SaveAs(sNewDir, PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
					sFilename = sNewDir
					bDoSave = False
				Catch ex As Exception
					MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
					e.Cancel = True
					Exit Sub
				End Try
			End If
		End If

		If bDoSave = False Then
			Dim nSaveDocID As Integer = 0
			' Backup cleanup and SetNewDocAzureProps run only when SaveDocument returns True, and
			' for SCWP documents sFilename is the temp copy. Each step ignores its own errors so
			' the next one still runs.
			If moCaseDoc.SaveDocument(nSaveDocID, String.Empty) Then
				Try
					ClearAutoSaveBackup(sFilename)
				Catch

				End Try

				Try
					ClearBackupRecovery(sFilename)
				Catch

				End Try

				Try
					SetNewDocAzureProps(nSaveDocID, 1)
				Catch

				End Try
			End If

			' The built-in save is cancelled even when SaveDocument fails, so Office does not also
			' write the file.
			e.Cancel = True
		End If

	End Sub
End Class
