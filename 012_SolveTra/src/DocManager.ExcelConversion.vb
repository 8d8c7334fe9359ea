' Converts a spreadsheet in XLS, XLSX, CSV or ODS form to XLSX. It copies the source into a fresh
' temporary directory, opens the copy in an Excel automation instance and saves it as an Open XML
' workbook. It then rewrites the package with SetEvlavelXML and MergeXlsXRuns and copies the
' result to the target folder. An XLSX input that already carries an evlavel stamp matching its
' write time within five seconds skips Excel and is only copied or reported. Every exit deletes
' the temporary directory, and failures after Excel starts jump to the Finish label, which closes
' the workbook, releases the COM objects and quits Excel only if no workbooks remain open.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml
Imports SolveTra.DocManagerResult
Imports GarlaZo
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.Word
Imports Path = System.IO.Path

Partial Public Class DocManager

    ''' <summary>
    ''' Fixes the third argument of the longer ConvertToDOCX overload to False and returns its
    ''' result unchanged.
    ''' </summary>
    Public Shared Function ConvertToDOCX(sOriginal As String, sPath As String) As DocManagerResult
        Return ConvertToDOCX(sOriginal, sPath, False)
    End Function

#Region "XLSX"
    ''' <summary>
    ''' Convert document into XLSX</summary>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function ConvertToXLSX(sOriginal As String, sPath As String) As DocManagerResult

        ' Result
        Dim oResult As New DocManagerResult()

        ' --- start ---
        Dim oTempPathResult As DocManagerResult = Nothing
        ' The COM references are declared before any work so that the shared cleanup at Finish can
        ' test them for Nothing on every path.
        Dim oExcel As Excel.Application = Nothing
        Dim oWb As Excel.Workbook = Nothing
        Dim sTempPath As String = String.Empty

        ' Create Temporary directory
        oTempPathResult = CreateTempPath()
        ' No temporary directory exists yet when CreateTempPath fails, so its own result is
        ' returned without any cleanup.
        If oTempPathResult.DocManagerException IsNot Nothing Then Return oTempPathResult
        sTempPath = oTempPathResult.Output
        oTempPathResult = Nothing

        ' Extract file name
        oResult.CurrentAction = "Extract File Name"
        Dim sFileName As String = String.Empty
        Dim sWorkPath As String = String.Empty
        ' Each Extract and Check helper signals failure by returning False, and the method then
        ' returns oResult as it stands.
        If Not ExtractFilePath(sOriginal, sTempPath, oResult, sFileName, sWorkPath) Then Return oResult

        ' Find out Target Path
        oResult.CurrentAction = "Check target path"
        If Not CheckTargetPath(oResult, sTempPath, sWorkPath, sPath) Then Return oResult

        ' check if file has extension
        oResult.CurrentAction = "Check original file"
        If Not CheckOriginalFile(sOriginal, oResult, sTempPath) Then Return oResult

        ' Get File Extension
        oResult.CurrentAction = "Extract File Extension"
        Dim sExtension As String = String.Empty
        ' Get File Extension
        If Not ExtractFileExtension(sOriginal, sTempPath, sFileName, oResult, sExtension) Then Return oResult
        ' Upper-casing makes the type test case-insensitive, so "xlsx" and "XLSX" are both
        ' accepted.
        Dim sType As String = sExtension.ToUpper()

        ' Check if file extension IsNot XLS, XLSX, CSV, ODS
        oResult.CurrentAction = "Check file type"
        ' Only these four types go on to conversion. Anything else, for example "DOC", ends here
        ' with NoConverterForThisType after the temporary directory is removed.
        If sType <> "XLS" AndAlso sType <> "XLSX" AndAlso sType <> "CSV" AndAlso sType <> "ODS" Then
            Dim myException As New System.Exception("Cannot convert a document of type " & sType & " to XLSX")
            oResult.DocManagerExceptionCode = ExceptionCode.NoConverterForThisType
            oResult.DocManagerException = myException
            ' delete temporary path
            Try
                If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
            Catch
            End Try
            Return oResult
        End If

        ' define original converted file
        Dim sOriginalConvertedFile As String = String.Empty

        ' If file is xlsx, check whether we need to save it, or whether is already saved to target path
        oResult.CurrentAction = "Check if already XLSX"
        If sType = "XLSX" Then

            ' set output path
            sOriginalConvertedFile = Path.Combine(sPath, sFileName)

            ' check if file is already evlavel file
            Dim oEvlavelXml As XmlDocument = Nothing
            ' Only a valid zip package can hold the evlavel part, so other files marked XLSX fall
            ' through to a normal conversion.
            If CBool(IsValidZip(sOriginal)) Then
                oEvlavelXml = GetEvlavelXML(sOriginal, sTempPath)
                Dim dFileLastModified As DateTime = NetworkSecurity.FileGetLastWriteTime(sOriginal)
                If oEvlavelXml IsNot Nothing Then
                    ' The stamp is read from the lastevlavelsave attribute of the evlavel
                    ' element, parsed as a date in the yyyyMMddHHmmssfff layout and compared
                    ' with the file's write time.
                    Dim oEvlavelSaveTime As XmlAttribute = CType(CType(oEvlavelXml.SelectSingleNode("evlavel"), XmlElement).Attributes.GetNamedItem("lastevlavelsave"), XmlAttribute)
                    Dim dEvlavelDate As Date = Date.ParseExact(oEvlavelSaveTime.Value, "yyyyMMddHHmmssfff", Globalization.CultureInfo.CurrentCulture)
                    ' The stamp and the file time may differ by five seconds.
                    If Math.Abs((dFileLastModified - dEvlavelDate).TotalMilliseconds) > 5000 Then
                        ' For example, a gap of 6200 ms exceeds 5000, so the stamp is treated as
                        ' stale and the file is converted again through Excel.
                        oEvlavelXml = Nothing
                    End If
                End If
                If oEvlavelXml IsNot Nothing Then
                    Try
                        oResult.CurrentAction = "Check if already XLSX - check whether target = original"
                        ' If the original already sits in the target folder,
                        ' sOriginalConvertedFile is the original file itself (same folder, same
                        ' name), so nothing is copied.
                        If Path.GetDirectoryName(sOriginal) = Path.GetDirectoryName(sOriginalConvertedFile) Then
                            oResult.DocManagerAdditionalOutputCode = AdditionalOutputCode.FileAlreadyConvertedSuccessfully
                            oResult.DocManagerAdditionalOutput = "File has already been converted successfully"
                        Else
                            NetworkSecurity.FileCopy(sOriginal, sOriginalConvertedFile, True)
                            oResult.DocManagerAdditionalOutputCode = AdditionalOutputCode.Info
                            oResult.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location."
                        End If
                        ' Clearing attributes such as read-only keeps the output file writable for
                        ' later runs.
                        NetworkSecurity.FileSetAttributes(sOriginalConvertedFile, FileAttributes.Normal)
                        ' make sure file modify date stays the same
                        NetworkSecurity.FileSetLastWriteTime(sOriginalConvertedFile, dFileLastModified)
                        ' delete temporary path
                        Try
                            If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
                        Catch
                        End Try
                        Return oResult
                    Catch ex As System.Exception
                        oResult.DocManagerExceptionCode = ExceptionCode.FileAccessError
                        oResult.DocManagerException = ex
                        ' delete temporary path
                        Try
                            If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
                        Catch
                        End Try
                        Return oResult
                    End Try
                End If

            End If

        End If

        ' make copy of original
        oResult.CurrentAction = "Copy Original file to Temporary location"
        Dim sTempFile As String = String.Empty
        Dim sConvertedTempFile As String = String.Empty
        Try
            ' Copy Original in temporary location
            sTempFile = Path.Combine(sTempPath, sFileName)
            ' Excel only ever opens this copy, so the original file is never locked or modified.
            NetworkSecurity.FileCopy(sOriginal, sTempFile, True)

            ' output file
            Dim lastPoint As Integer = sFileName.LastIndexOf(".")
            If lastPoint < 0 Then
                sConvertedTempFile = Path.Combine(sTempPath, sFileName & ".xlsx")
                sOriginalConvertedFile = Path.Combine(sPath, sFileName & ".xlsx")
            Else
                sConvertedTempFile = Path.Combine(sTempPath, sFileName.Substring(0, lastPoint) & ".xlsx")
                sOriginalConvertedFile = Path.Combine(sPath, sFileName.Substring(0, lastPoint) & ".xlsx")
            End If
        Catch ex As System.Exception
            oResult.DocManagerExceptionCode = ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            ' delete temporary path
            Try
                If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
            Catch
            End Try
            Return oResult
        End Try

        ' remove read only status from temporary copy
        oResult.CurrentAction = "Make sure temporary copy is not read only"
        Try
            ' Set attributes
            NetworkSecurity.FileSetAttributes(sTempFile, FileAttributes.Normal)
        Catch ex As System.Exception
            oResult.DocManagerExceptionCode = ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            ' delete temporary path
            Try
                If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
            Catch
            End Try
            Return oResult
        End Try


        ' --- end ---
        ' Create new Excel application instance
        oResult.CurrentAction = "Create Excel Application Object"
        Try
            ' Failing to create the application is reported as MicrosoftApplicationError. Nothing
            ' has been opened yet, so only the temporary directory needs removing.
            oExcel = New Excel.Application()
        Catch ex As Exception
            oResult.DocManagerExceptionCode = ExceptionCode.MicrosoftApplicationError
            oResult.DocManagerException = ex
            ' delete temporary path
            Try
                If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
            Catch
            End Try
            Return oResult
        End Try
        ' Make sure no warnings are shown.
        oResult.CurrentAction = "Open temporary copy"
        ' Records whether this code switched DisplayAlerts off, so it restores only a setting it
        ' changed itself.
        Dim bAlertsChanged = False
        Try
            ' open file
            oWb = oExcel.Workbooks.Open(sTempFile, , False)
        Catch ex As Exception
            Try
                ' try opening with different temp locations and repairing in case of corruption
                ' set to a different temporary location
                Dim sTmpFile As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(sTempFile))
                ' A leftover file from an earlier run is removed first so the SaveAs to this name
                ' does not collide with it.
                If File.Exists(sTmpFile) Then
                    Try
                        File.SetAttributes(sTmpFile, FileAttributes.Normal)
                    Catch
                    End Try
                    Try
                        File.Delete(sTmpFile)
                    Catch
                    End Try
                End If
                ' With alerts off, Excel does not stop at repair or overwrite prompts that no one
                ' could answer in an unattended instance.
                If oExcel.DisplayAlerts Then
                    oExcel.DisplayAlerts = False
                    bAlertsChanged = True
                End If
                ' open file
                oWb = oExcel.Workbooks.Open(sTempFile, , False, , , , , , , , , , , , Excel.XlCorruptLoad.xlRepairFile)
                oWb.SaveAs(sTmpFile)
                ' copy and rename
                If File.Exists(sTempFile) Then
                    Try
                        File.SetAttributes(sTempFile, FileAttributes.Normal)
                    Catch
                    End Try
                    Try
                        File.Delete(sTempFile)
                    Catch
                    End Try
                End If
                oWb.SaveAs(sTempFile)
                ' delete
                If File.Exists(sTmpFile) Then
                    Try
                        File.SetAttributes(sTmpFile, FileAttributes.Normal)
                    Catch
                    End Try
                    Try
                        ' The intermediate file in the system temp folder is no longer needed once
                        ' the workbook has been saved back over sTempFile.
                        File.Delete(sTmpFile)
                    Catch
                    End Try
                End If
                If bAlertsChanged Then
                    oExcel.DisplayAlerts = True
                End If
                bAlertsChanged = False
            Catch ex2 As Exception
                oResult.DocManagerExceptionCode = ExceptionCode.MicrosoftApplicationError
                oResult.DocManagerException = ex
                ' Jumping to Finish closes and releases whatever Excel objects exist and still
                ' deletes the temporary directory.
                GoTo Finish
            End Try
        End Try
        oResult.CurrentAction = "Save Temporary Xlsx"
        ' Save copy
        Try
            If oExcel.DisplayAlerts Then
                oExcel.DisplayAlerts = False
                bAlertsChanged = True
            End If
            ' xlOpenXMLWorkbook writes the .xlsx format whatever the input type was, so CSV, ODS
            ' and XLS all end up as XLSX here.
            oWb.SaveAs(sConvertedTempFile, XlFileFormat.xlOpenXMLWorkbook)
            If bAlertsChanged Then
                oExcel.DisplayAlerts = True
            End If
        Catch ex As Exception
            oResult.DocManagerExceptionCode = ExceptionCode.MicrosoftApplicationError
            oResult.DocManagerException = ex
            GoTo Finish
        End Try

        ' close file
        oResult.CurrentAction = "Close Temporary Xlsx"
        Try
            ' The workbook is closed without saving because SaveAs has already written the
            ' converted file.
            oWb.Close(XlSaveAction.xlDoNotSaveChanges)
        Catch ex As Exception
            oResult.DocManagerExceptionCode = ExceptionCode.MicrosoftApplicationError
            oResult.DocManagerException = ex
            GoTo Finish
        End Try

#Region "CleanOffice"
        Try
            Try
                ' Excel is released here on the success path, before the package is rewritten
                ' below. Setting oWb and oExcel to Nothing makes the same steps at Finish do
                ' nothing.
                If oWb IsNot Nothing Then Marshal.FinalReleaseComObject(oWb)
            Catch
            End Try
        Catch
        End Try
        Try
            oWb = Nothing
        Catch
        End Try
        'do not try to quit an instance of Excel that was already running on the machine
        Try
            ' Quit is skipped while other workbooks are open, so an Excel instance that is still
            ' serving other workbooks keeps running.
            If oExcel IsNot Nothing AndAlso oExcel.Workbooks.Count = 0 Then oExcel.Quit()
        Catch
        End Try
        Try
            If oExcel IsNot Nothing Then Marshal.FinalReleaseComObject(oExcel)
        Catch
        End Try
        Try
            oExcel = Nothing
        Catch
        End Try
#End Region

        ' Write evlavel XML
        Try
            ' A returned exception stops the run with ArchiveHandlerError, but a thrown exception
            ' is swallowed by the empty Catch and conversion continues.
            Dim myException = SetEvlavelXML(sConvertedTempFile, sTempPath, False)
            If myException IsNot Nothing Then
                oResult.DocManagerExceptionCode = ExceptionCode.ArchiveHandlerError
                oResult.DocManagerException = myException
                GoTo Finish
            End If
        Catch ex As Exception
        End Try

        ' Remove Empty <r> <t> tags from temp files
        Try
            ' A returned exception maps to ParseError and skips the final copy, while a thrown one
            ' is ignored here as well.
            Dim myMergeException = MergeXlsXRuns(sConvertedTempFile, sTempPath)
            If myMergeException IsNot Nothing Then
                oResult.DocManagerExceptionCode = ExceptionCode.ParseError
                oResult.DocManagerException = myMergeException
                GoTo Finish
            End If
        Catch ex As Exception
        End Try

        ' copy to output
        Try
            ' The file reaches the target folder only after both rewrites succeed, overwriting any
            ' existing file of the same name.
            NetworkSecurity.FileCopy(sConvertedTempFile, sOriginalConvertedFile, True)
        Catch ex As Exception
            oResult.DocManagerExceptionCode = ExceptionCode.FileAccessError
            oResult.DocManagerException = ex
            GoTo Finish
        End Try
        oResult.DocManagerAdditionalOutputCode = AdditionalOutputCode.Info
        oResult.DocManagerAdditionalOutput = "File saved as: " & sOriginalConvertedFile
        ' Output is set only on this success path. Failed runs leave it unset and carry the
        ' exception instead.
        oResult.Output = sOriginalConvertedFile

        ' finish
Finish:
#Region "CleanOffice"
        ' Finish is reached on success and after every failure once Excel exists. If a failure
        ' came before the close above, the workbook is still open and is closed here without
        ' saving.
        Try
            If oWb IsNot Nothing Then oWb.Close(XlSaveAction.xlDoNotSaveChanges)
        Catch
        End Try
        Try
            If oWb IsNot Nothing Then Marshal.FinalReleaseComObject(oWb)
        Catch
        End Try
        Try
            oWb = Nothing
        Catch
        End Try
        'do not try to quit an instance of Excel that was already running on the machine
        Try
            If oExcel IsNot Nothing AndAlso oExcel.Workbooks.Count = 0 Then oExcel.Quit()
        Catch
        End Try
        Try
            If oExcel IsNot Nothing Then Marshal.FinalReleaseComObject(oExcel)
        Catch
        End Try
        Try
            oExcel = Nothing
        Catch
        End Try
#End Region

        ' delete temporary path
        Try
            ' The temporary directory is deleted last, after Excel has been released, so its files
            ' are no longer held open.
            If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
        Catch
        End Try

        ' The result is returned on both success and failure, with CurrentAction naming the last
        ' step that was attempted.
        Return oResult

    End Function

#End Region

End Class
