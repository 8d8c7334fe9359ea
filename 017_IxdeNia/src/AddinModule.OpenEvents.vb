' Reacts to Excel workbooks and PowerPoint presentations being opened. A path filter first accepts
' only files under the local application data Evlavel folders, and an accepted file that also lies
' under Globals.SCWPFolder is re-saved into a fresh GUID-named temp folder so the user edits a
' copy. For that copy, RetrieveEvlavelDocProperties reads the document's Evlavel properties and
' stores its last write time through CaseDoc. If that fails, or the file came from the
' MoveActionTemp folder, a one-second Windows Forms timer hands a RetrieveEvlavelPropertiesClass
' to mtGetEvlavelProperties_Tick instead. In Excel, one specific COM error schedules
' mtCannotOpenDuplicatExcel_Tick, which closes the active workbook.
Option Strict Off
Option Explicit On

Imports AddinExpress.MSO
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports GalvoNix
Imports KHCaseDocs
Imports GarlaZo

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule


#Region " OLD File Handling Events "


    ''' <summary>
    ''' Excel open handler: filter the path, maybe swap the open workbook to a temp copy, then read
    ''' properties now or on a retry timer.
    ''' </summary>
    Private Sub AdxExcelAppEvents1_WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object)

        Dim bEnableNoVBAWorking As Boolean = False
        Dim sPath As String = String.Empty
        Dim sFullName As String = String.Empty
        Dim sOrigFullName As String = String.Empty
        Dim sNewFullName As String = String.Empty
        If hostObj IsNot Nothing Then

            Try
                ' Retrieve the full filename
                sFullName = hostObj.FullName
                sOrigFullName = sFullName

                Dim sExcelCopyName As String = "EXCEL"

                ' Does it exist in the SCWP folder and in our special folder
                ' If It is an email attachment or is in the scwp Folder, we create a copy so not tom modify in case the user decides first to close anyway.
                Dim sDirectory As String = String.Empty

                Try
                    ' GetDirectoryName throws on malformed paths; the Catch maps that to an empty
                    ' directory, which the filter below rejects.
                    sDirectory = Path.GetDirectoryName(sOrigFullName)
                Catch ex As Exception
                    sDirectory = String.Empty
                End Try

                Dim bFail As Boolean = False
                ' bFail is set for UNC paths, for drive paths outside LocalApplicationData, and
                ' for paths without an Evlavel folder plus an EXCEL, AzurePrecedents or
                ' MoveActionTemp folder.
                If String.IsNullOrEmpty(sDirectory) Then
                    bFail = True
                ElseIf sOrigFullName.IndexOf("\\") = 0 Then
                    bFail = True
                ElseIf sOrigFullName.IndexOf(":\") >= 0 Then
                    If sOrigFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        bFail = True
                    ElseIf sOrigFullName.IndexOf("\Evlavel\") < 0 Then
                        bFail = True
                    ElseIf (sOrigFullName.IndexOf("\" & sExcelCopyName & "\") < 0) AndAlso (sOrigFullName.IndexOf("\AzurePrecedents\") < 0) AndAlso (sOrigFullName.IndexOf("\MoveActionTemp\") < 0) Then
                        bFail = True
                    End If

                End If

                If bFail = False Then
                    sPath = Globals.SCWPFolder
                    ' A GUID without dashes gives a new 32-character folder on every open. The
                    ' prefix test further down can therefore match only a copy made in this call.
                    sNewFullName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sExcelCopyName, "Temp", Guid.NewGuid.ToString.Replace("-", ""))


                    ' Case-insensitive prefix test against the SCWP folder; the length check keeps
                    ' Substring from throwing on a shorter path.
                    If (sOrigFullName.Length >= sPath.Length) AndAlso (sOrigFullName.Substring(0, sPath.Length).ToLower = sPath.ToLower) Then
                        bEnableNoVBAWorking = True
                    End If

                    If bEnableNoVBAWorking = True Then
                        Dim sNewFileName As String = sNewFullName

                        Try
                            ' Failures are ignored here. If the folder is still missing, SaveAs
                            ' throws into the outer Catch.
                            Directory.CreateDirectory(sNewFileName)
                        Catch ex As Exception

                        End Try

                        sNewFileName = Path.Combine(sNewFileName, CaseDoc.GetUnversionedFilename(sOrigFullName))


                        ' SaveAs moves the open workbook to the copy, so later edits never touch
                        ' the original file.
                        hostObj.SaveAs(sNewFileName)


                        ' Recording the copy's path lets the prefix test below recognise that a
                        ' copy was made.
                        sOrigFullName = sNewFileName
                    End If
                End If

            Catch ex As Exception
                Try
                    ' For a non-COM exception TryCast yields Nothing, and the inner Catch swallows
                    ' the resulting error. Only this one COM error code schedules the one-second
                    ' delayed close.
                    If TryCast(ex, Runtime.InteropServices.COMException).ErrorCode = -2146827284 Then
                        ' Cannot open duplicate Excel document
                        Dim oTimer As New Timer
                        AddHandler oTimer.Tick, AddressOf mtCannotOpenDuplicatExcel_Tick
                        oTimer.Interval = 1000
                        oTimer.Start()
                        ' Returning here skips property retrieval for the workbook that is about
                        ' to be closed.
                        Return
                    End If

                Catch
                End Try
            End Try
        End If

        ' sNewFullName is non-empty only when the path passed the filter.
        If String.IsNullOrEmpty(sNewFullName) = False Then
            If sOrigFullName.IndexOf(sNewFullName, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                ' Retrieve Properties of the document first
                ' If it fails, try again on a timer
                Try
                    ' The original path, not the copy's, is passed, so properties are tied to the
                    ' file the user opened.
                    If RetrieveEvlavelDocProperties(hostObj, sFullName) = False Then
                        Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                        oRetryParams.FullName = sFullName
                        ' If the immediate read fails, the timer handler gets the same original
                        ' path with Attempt set to 5.
                        oRetryParams.Attempt = 5
                        Dim oTimer As New Timer
                        oTimer.Tag = oRetryParams
                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1 * 1000
                        oTimer.Start()
                    End If
                Catch
                End Try
            Else
                ' Example: <LocalAppData>\Evlavel\KHFramework\Temp\MoveActionTemp\Letter.xlsx
                ' passes the filter through MoveActionTemp but is not under SCWP. No copy is made,
                ' the GUID prefix fails, and this prefix matches instead.
                sNewFullName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "MoveActionTemp")


                If sOrigFullName.IndexOf(sNewFullName, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    ' We have saved into the Temp copy folder 
                    Try
                        ' Only the file name, for example "Letter.xlsx", reaches the timer; there
                        ' is no immediate read attempt on this branch.
                        sFullName = Path.GetFileName(sFullName)

                        ' So retrieving Properties now from server
                        Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                        oRetryParams.FullName = sFullName
                        oRetryParams.Attempt = 5

                        Dim oTimer As New Timer
                        oTimer.Tag = oRetryParams

                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1 * 1000
                        oTimer.Start()
                    Catch
                    End Try
                End If
            End If
        End If

    End Sub 'AdxExcelAppEvents1_WorkbookOpen

    ''' <summary>
    ''' PowerPoint counterpart of the Excel handler, with the same filter and follow-up. It differs
    ''' in how .ppt files are copied and in swallowing every exception without a duplicate-file
    ''' check.
    ''' </summary>
    Private Sub AdxPowerPointAppEvents1_PresentationOpen(ByVal sender As Object, ByVal hostObj As Object)

        Dim bEnableNoVBAWorking As Boolean = False
        Dim sPath As String = String.Empty
        Dim sFullName As String = String.Empty
        Dim sOrigFullName As String = String.Empty
        Dim sNewFullName As String = String.Empty

        If hostObj IsNot Nothing Then
            Try
                ' Retrieve the full filename
                sFullName = hostObj.FullName
                sOrigFullName = sFullName


                Dim sPowerCopyName As String = "POWERPOINT"
                ' Does it exist in the SCWP folder and in our special folder
                ' If It is an email attachment or is in the scwp Folder, we create a copy so not tom modify in case the user decides first to close anyway.

                ' If so save it to the special folder.
                ' Otherwise continue as normal
                Dim sDirectory As String = String.Empty

                Try
                    sDirectory = Path.GetDirectoryName(sOrigFullName)
                Catch ex As Exception
                    sDirectory = String.Empty
                End Try

                Dim bFail As Boolean = False
                If String.IsNullOrEmpty(sDirectory) Then
                    bFail = True
                ElseIf sOrigFullName.IndexOf("\\") = 0 Then
                    bFail = True
                ElseIf sOrigFullName.IndexOf(":\") >= 0 Then
                    If sOrigFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        bFail = True
                    ElseIf sOrigFullName.IndexOf("\Evlavel\") < 0 Then
                        bFail = True
                    ElseIf (sOrigFullName.IndexOf("\" & sPowerCopyName & "\") < 0) AndAlso (sOrigFullName.IndexOf("\AzurePrecedents\") < 0) AndAlso (sOrigFullName.IndexOf("\MoveActionTemp\") < 0) Then
                        bFail = True
                    End If

                End If

                If bFail = False Then

                    sPath = Globals.SCWPFolder
                    sNewFullName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sPowerCopyName, "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                    If (sOrigFullName.Length >= sPath.Length) AndAlso (sOrigFullName.Substring(0, sPath.Length).ToLower = sPath.ToLower) Then
                        bEnableNoVBAWorking = True
                    End If
                    If bEnableNoVBAWorking = True Then
                        Dim sNewFileName As String = sNewFullName
                        Try
                            Directory.CreateDirectory(sNewFileName)
                        Catch ex As Exception

                        End Try

                        sNewFileName = Path.Combine(sNewFileName, CaseDoc.GetUnversionedFilename(sOrigFullName))
                        ' Other formats are saved straight to the copy path in the default format
                        ' for the presentation.
                        If Path.GetExtension(sOrigFullName).ToLower <> ".ppt" Then
                            CType(hostObj, Microsoft.Office.Interop.PowerPoint.Presentation).SaveAs(sNewFileName, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
                        Else
                            ' For .ppt the presentation is closed and released, the file is
                            ' copied, and the copy is reopened.
                            CType(hostObj, Microsoft.Office.Interop.PowerPoint.Presentation).Close()
                            Runtime.InteropServices.Marshal.ReleaseComObject(hostObj)


                            NetworkSecurity.FileCopy(sOrigFullName, sNewFileName)
                            ' hostObj now points at the reopened presentation, so the property
                            ' read below uses the copy. Open is called with ReadOnly and Untitled
                            ' both false.
                            hostObj = CType(HostApplication, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Open(sNewFileName, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

                        End If
                        sOrigFullName = sNewFileName
                    End If
                End If

            Catch ex As Exception

            End Try
        End If

        If String.IsNullOrEmpty(sNewFullName) = False Then
            If sOrigFullName.IndexOf(sNewFullName, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                ' Retrieve Properties of the document first
                ' If it fails, try again on a timer
                Try
                    If RetrieveEvlavelDocProperties(hostObj, sFullName) = False Then
                        Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                        oRetryParams.FullName = sFullName
                        oRetryParams.Attempt = 5
                        Dim oTimer As New Timer
                        oTimer.Tag = oRetryParams
                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1 * 1000
                        oTimer.Start()
                    End If
                Catch
                End Try
            Else
                sNewFullName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "MoveActionTemp")


                If sOrigFullName.IndexOf(sNewFullName, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    ' We have saved into the Temp copy folder 
                    Try
                        sFullName = Path.GetFileName(sFullName)

                        ' So retrieving Properties now from server
                        Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                        oRetryParams.FullName = sFullName
                        oRetryParams.Attempt = 5

                        Dim oTimer As New Timer
                        oTimer.Tag = oRetryParams

                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1 * 1000
                        oTimer.Start()
                    Catch
                    End Try
                End If
            End If
        End If

    End Sub 'AdxPowerPointAppEvents1_PresentationOpen

#End Region

    ''' <summary>
    ''' Returns True only when the site code equals NetworkSecurity.SiteGuid and lCRN is non-zero,
    ''' and the last write time was then fetched and stored. Any exception gives False, which makes
    ''' callers start the retry timer.
    ''' </summary>
    Private Shared Function RetrieveEvlavelDocProperties(ByVal hostObj As Object, ByVal sFullName As String) As Boolean

        Dim sSiteCode As String = String.Empty
        Dim lCRN As Integer = 0
        Dim lDocID As Integer = 0
        Dim bReturnVal As Boolean = False
        Try
            GetEvlavelProperties(hostObj, sSiteCode, lCRN, lDocID, sFullName)
            ' Documents from another site, or without a case reference, are left alone and count
            ' as a failed read.
            If (sSiteCode = NetworkSecurity.SiteGuid) AndAlso (lCRN <> 0) Then

                ' Try to save the Properties
                Dim dLastWrite As DateTime = NetworkSecurity.FileGetLastWriteTime(lCRN, 0, sFullName)
                If lCRN <> 0 Then
                    CaseDoc.StoreLastWriteTime(lCRN, lDocID, dLastWrite)
                    bReturnVal = True
                End If

            End If
        Catch ex As Exception

        End Try
        Return bReturnVal
    End Function


    ''' <summary>
    ''' Timer callback that runs once: the timer is stopped and disposed before anything else, so it
    ''' cannot fire again.
    ''' </summary>
    Private Sub mtCannotOpenDuplicatExcel_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim oTimer As Timer = TryCast(sender, Timer)
        If oTimer IsNot Nothing Then
            Try
                oTimer.Stop()
            Catch
            End Try
            Try
                oTimer.Dispose()
            Catch
            End Try
        End If

        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
            MsgBox("You cannot work on multiple versions of the same Evlavel Excel Workbook at the same time", MsgBoxStyle.Exclamation, "Must close this workbook")
            ' Closes whichever workbook is active when the timer fires, discarding its changes.
            TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
        End If

    End Sub


#Region " Deprecated code "

    ''' <summary>
    ''' Remembers a hash per path in moDocumentSaves and returns True only when the new hash matches
    ''' the stored one byte for byte. Example: first call for "a.xlsx" stores the hash and returns
    ''' False; a second call with the same bytes returns True; a changed hash replaces the entry and
    ''' returns False.
    ''' </summary>
    Private Shared Function CheckPathHash(ByVal sPath As String, ByVal bHash As Byte()) As Object
        If moDocumentSaves.ContainsKey(sPath) = False Then
            moDocumentSaves.Add(sPath, bHash)
            Return False
        End If
        Dim bDocSave As Byte() = Nothing
        Try
            bDocSave = moDocumentSaves.Item(sPath)
            ' A length mismatch counts as a change; it also keeps the byte loop within both
            ' arrays.
            If bDocSave.Length <> bHash.Length Then
                moDocumentSaves.Remove(sPath)
                moDocumentSaves.Add(sPath, bHash)
                Return False
            End If

            For lCount As Integer = 0 To bHash.Length - 1
                If bHash(lCount) <> bDocSave(lCount) Then
                    moDocumentSaves.Remove(sPath)
                    moDocumentSaves.Add(sPath, bHash)
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            ' After the message the code falls through, replacing the stored hash and returning
            ' False.
            MsgBox("PINO 010 Unexpected Error comparing Hashes: " & ex.Message)
        End Try
        moDocumentSaves.Remove(sPath)
        moDocumentSaves.Add(sPath, bHash)
        Return False


    End Function

    ''' <summary>
    ''' Applies the same folder filter as the open handlers, plus a test for paths starting with
    ''' "http". It returns False only for a local path under LocalApplicationData\…\Evlavel\ that
    ''' contains sLocalPath, AzurePrecedents or MoveActionTemp as a folder.
    ''' </summary>
    Private Shared Function IsLocal(ByVal sPath As String, ByVal sLocalPath As String) As Boolean
        If sPath.IndexOf("\\") = 0 Then Return True
        If sPath.IndexOf("http", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then Return True
        ' Here a path without ":\" returns True, whereas in the open handlers such a path leaves
        ' bFail False and passes the filter.
        If sPath.IndexOf(":\") < 0 Then Return True
        If sPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then Return True
        If sPath.IndexOf("\Evlavel\") < 0 Then Return True
        If (sPath.IndexOf("\" & sLocalPath & "\") < 0) AndAlso (sPath.IndexOf("\AzurePrecedents\") < 0) AndAlso (sPath.IndexOf("\MoveActionTemp\") < 0) Then Return True
        Return False
    End Function

#End Region


End Class
