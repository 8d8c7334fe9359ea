' SimplifyPDF flattens a PDF by rendering every page into a TIFF image with Aspose.Pdf and then
' converting that TIFF back into a PDF through the ConvertToPDF chain. The result is written next
' to the source file with " - Simplified" appended to its name. Order matters: PrepareConverter
' validates first, the licence is loaded before any Aspose call, and the temp PDF copy is disposed
' and deleted before the TIFF is checked and converted. Each ConvertToPDF overload fills in
' default flags and forwards to a longer overload.
Imports System.IO

Imports AW = Aspose.Words
Imports AC = Aspose.Cells
Imports AP = Aspose.Pdf
Imports System.Net.Mail

Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class Pose

#Region "Simplify"

    ''' <summary>
    ''' Returns the ConverterResult of the final conversion, with ConvertedFile repointed to the
    ''' simplified copy; every failure returns early with a response code and a message in Data.
    ''' </summary>
    Public Shared Function SimplifyPDF(sFile As String) As ConverterResult
        Const CPDF As String = "pdf"

        Dim oResult As ConverterResult

        Dim sSourceExtn As String = String.Empty

        Const CBriefInfoFile As String = ""
        ' No brief information or target is passed; any non-ok response from PrepareConverter is
        ' handed back unchanged.
        oResult = PrepareConverter(sFile, CBriefInfoFile, String.Empty, False, String.Empty)
        If oResult.Response <> ConverterResponse.ok Then Return oResult
        If String.IsNullOrEmpty(sFile) Then
            oResult = New ConverterResult
            oResult.Response = ConverterResponse.filenotfound
            Return oResult
        End If


        sSourceExtn = Path.GetExtension(sFile)
        ' Strips the dot and lowercases, so "Report.PDF" gives "pdf"; a file without an extension
        ' keeps an empty string and fails the check below.
        If String.IsNullOrEmpty(sSourceExtn) = False Then sSourceExtn = sSourceExtn.Substring(1).ToLower
        'Only supporting PDF as Input file type
        If sSourceExtn <> CPDF Then
            oResult.Response = ConverterResponse.filetypenotsupported
            Return oResult
        End If

        GetPDFLicence()

        Dim sToCopy As String = String.Empty
        Dim sOrgPDF As String = String.Empty
        Dim oWorkingPDF As AP.Document = Nothing
        Dim oTextAbsorber As AP.Text.TextAbsorber = Nothing
        Dim sTempFileToDelete As String = String.Empty

        Try
            sToCopy = Path.GetTempPath
            If Directory.Exists(sToCopy) = False Then
                oResult.Response = ConverterResponse.unknownerror
                oResult.Data = "Temp folder not found"
            End If
            ' The working copy keeps the source file name inside the temp folder; a stale copy is
            ' made writable and removed first, because File.Copy without overwrite throws when the
            ' target exists.
            sToCopy = Path.Combine(sToCopy, Path.GetFileName(sFile))
            If File.Exists(sToCopy) Then
                File.SetAttributes(sToCopy, FileAttributes.Normal)
                File.Delete(sToCopy)
            End If

            ' sOrgPDF remembers the temp copy, not the caller's file, so the later delete only
            ' removes the working copy.
            sOrgPDF = sToCopy
            File.Copy(sFile, sToCopy)
            oWorkingPDF = New AP.Document(sToCopy)

            ' Pages are rasterised at 215 DPI, which turns text and vectors into images.
            Dim oRes As New AP.Devices.Resolution(215)
            Dim oDPDF As New AP.Devices.TiffDevice(oRes)

            ' The TIFF sits beside the temp copy, e.g. temp\Report.pdf renders to
            ' temp\Report.tiff.
            sToCopy = Path.Combine(Path.GetDirectoryName(sToCopy), Path.GetFileNameWithoutExtension(sToCopy) & ".tiff")
            oDPDF.Process(oWorkingPDF, sToCopy)

        Catch ex As Exception
            oResult.Data = ex.Message
            oResult.Response = ConverterResponse.unknownerror
            Return oResult

        Finally
            If oTextAbsorber IsNot Nothing Then
                Try
                    oTextAbsorber = Nothing
                Catch
                End Try
            End If

            ' Disposing the Aspose document releases the temp PDF so the File.Delete after this
            ' block can remove it.
            If oWorkingPDF IsNot Nothing Then
                Try
                    oWorkingPDF.Dispose()
                Catch
                End Try
                oWorkingPDF = Nothing
            End If
        End Try

        Try
            File.Delete(sOrgPDF)
        Catch ex As Exception
            oResult.Data = "Trying to clean up Work PDF: " & ex.Message
            oResult.Response = ConverterResponse.unknownerror
            Return oResult
        End Try

        Try
            ' A render that produced no file is reported here rather than failing inside
            ' ConvertToPDF.
            If File.Exists(sToCopy) = False Then
                oResult.Data = "TIFF File not found after render"
                oResult.Response = ConverterResponse.unknownerror
                Return oResult
            End If
        Catch ex As Exception
            oResult.Data = "Checking for TIFF File after render: " & ex.Message
            oResult.Response = ConverterResponse.unknownerror
            Return oResult
        End Try

        'Convert back to PDF
        oResult = ConvertToPDF(sToCopy, Path.GetDirectoryName(sToCopy), Path.GetFileNameWithoutExtension(sToCopy), True, False, Nothing, False, False, True)
        ' The TIFF is converted in the temp folder under the same base name; passing True as the
        ' last argument keeps TIFF file sizes.
        If oResult.Response <> ConverterResponse.ok Then Return oResult

        Try
            ' Removing the TIFF is best effort; a failure here does not affect the result.
            File.Delete(sToCopy)
        Catch
        End Try

        Try
            If File.Exists(oResult.ConvertedFile) Then
                ' Builds the output beside the source, e.g. C:\Docs\Report.pdf becomes
                ' C:\Docs\Report - Simplified.pdf. A path longer than 250 characters is cut to 200
                ' and the suffix is added again, so the result is 200 + 13 + 4 = 217 characters.
                sFile = Path.Combine(Path.GetDirectoryName(sFile), Path.GetFileNameWithoutExtension(sFile) & " - Simplified")
                If sFile.Length > 250 Then
                    sFile = (sFile.Substring(0, 200)) & " - Simplified"
                End If
                sFile = sFile & ".pdf"
                ' An existing simplified file is overwritten.
                File.Copy(oResult.ConvertedFile, sFile, True)

            End If
            File.Delete(oResult.ConvertedFile)

        Catch ex As Exception
            ' On failure the converted temp file is made writable and deleted before the error is
            ' returned.
            Try
                File.SetAttributes(oResult.ConvertedFile, FileAttributes.Normal)
            Catch
            End Try
            Try
                File.Delete(oResult.ConvertedFile)
            Catch
            End Try
            oResult.Response = ConverterResponse.unknownerror
            oResult.Data = "Trying to copy converted file back to original: " & ex.Message
            Return oResult
        End Try

        oResult.ConvertedFile = sFile

        Return oResult

    End Function

#End Region


    ''' <summary>
    ''' These overloads only supply defaults and delegate. The nine-flag overload below passes False
    ''' as the final argument, while ConvertToPDFForQuickPreview passes True.
    ''' </summary>
    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, String.Empty, True, False, Nothing, False, False, False, False)

    End Function

    ''' <summary>
    ''' Goes through the nine-argument overload, which adds the final False itself.
    ''' </summary>
    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, bIncludeTrackChanges As Boolean) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, String.Empty, True, bIncludeTrackChanges, Nothing, False, False, False)

    End Function

    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, False, Nothing, False, False, False, False)

    End Function

    Public Shared Function ConvertToPDFForQuickPreview(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, False, Nothing, False, False, False, True)

    End Function

    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean, oBriefInfo As BriefInformation) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, False, oBriefInfo, False, False, False, False)

    End Function

    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean, bIncludeTrackChanges As Boolean, oBriefInfo As BriefInformation) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, bIncludeTrackChanges, oBriefInfo, False, False, False, False)

    End Function

    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean, bIncludeTrackChanges As Boolean, oBriefInfo As BriefInformation, bMustResolveRotation As Boolean, bEmbedWordFonts As Boolean) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, bIncludeTrackChanges, oBriefInfo, bMustResolveRotation, bEmbedWordFonts, False, False)

    End Function

    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean, bIncludeTrackChanges As Boolean, oBriefInfo As BriefInformation, bMustResolveRotation As Boolean, bEmbedWordFonts As Boolean, bMustKeepTiffFileSizes As Boolean) As ConverterResult

        Return ConvertToPDF(sFile, sToFolder, sToFileName, bOverWriteIfExists, bIncludeTrackChanges, oBriefInfo, bMustResolveRotation, bEmbedWordFonts, bMustKeepTiffFileSizes, False)

    End Function


End Class
