' Converts a file to plain text or to DOCX, or writes supplied text into a new DOCX, and reports
' the outcome in a ConverterResult: Action names the current step, Response the outcome, Data a
' message, and ConvertedFile the output path. Each public function first calls PrepareConverter
' and returns at once unless it reports ok. The work runs inside Try blocks that turn any
' exception into unknownerror with the exception message. A final check confirms the target file
' exists; on success Action and Data are cleared and ConvertedFile is set. ConvertToDocX picks its
' converter from the source extension and temporarily clears the attributes of a local source
' file, restoring them afterwards.
Imports system.text.RegularExpressions
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Drawing.Printing
Imports Aspose.Cells
Imports Aspose.Cells.Charts
Imports Aspose.Cells.Rendering
Imports Aspose.Words
Imports Aspose.Pdf
Imports System.Text
Imports Aspose.Words.Saving
Imports System.Security.Cryptography
Imports Aspose.Html
Imports Aspose.Slides
Imports System.Net.Mail

Partial Public Class Pose


#Region "Fairly straightforward format-to-format converters"

    Public Shared Function ConvertToText(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        Dim r As ConverterResult
        r = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "txt")
        If r.Response <> ConverterResponse.ok Then
            Return r
        End If

        Try
            ' The one-argument overload replaces r entirely, and its Data carries the extracted
            ' text. If it throws, r keeps the PrepareConverter result with the error fields
            ' overwritten.
            r = ConvertToText(sFile)
        Catch ex As Exception
            r.Action = "Extracting Text"
            r.Response = ConverterResponse.unknownerror
            r.Data = ex.Message
        End Try
        If r.Response <> ConverterResponse.ok Then
            Return r
        End If

        Try
            ' r.Data still holds the extracted text here; it is cleared before a successful
            ' return, so callers get only the file path.
            System.IO.File.WriteAllText(sToFileName, r.Data, System.Text.Encoding.UTF8)
        Catch ex As Exception
            r.Action = "Writing Output File"
            r.Response = ConverterResponse.unknownerror
            r.Data = ex.Message
            Return r
        End Try

        ' Action is set before the check so that a failure here is reported against this step
        ' rather than the previous one.
        r.Action = "Check that target file exists after conversion"
        Dim bExists As Boolean = False
        Try
            bExists = System.IO.File.Exists(sToFileName)
        Catch ex As Exception
            r.Data = ex.Message
            r.Response = ConverterResponse.unknownerror
            Return r
        End Try
        If bExists = False Then
            r.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            r.Response = ConverterResponse.unknownerror
            Return r
        End If

        ' On success both Action and Data are emptied, leaving ConvertedFile as the only payload.
        r.Action = ""

        r.Data = ""

        r.ConvertedFile = sToFileName
        Return r

    End Function

    Public Shared Function ConvertToDocX(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        Dim r As ConverterResult
        r = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "docx")
        If r.Response <> ConverterResponse.ok Then
            Return r
        End If

        ' The leading dot is stripped and the case lowered, so "report.PDF" gives "pdf". A name
        ' with no extension stays empty.
        Dim sSourceFileExtension As String = System.IO.Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sSourceFileExtension) = False Then
            sSourceFileExtension = sSourceFileExtension.Substring(1).ToLower
        End If

        'a few cheats

        Dim bFileAttributesMadeNormal As Boolean = False
        Dim fa As System.IO.FileAttributes

        If sFile.ToLower.StartsWith("http") Then
            Select Case sSourceFileExtension
                Case "html", "htm", "xhtml", "mhtml", ""

                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        'conversion of html to docx uses a slighly different process if it is a web address
                        sSourceFileExtension = "webpage"

                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        'conversion of html to docx uses a slighly different process if it is a web address
                        sSourceFileExtension = "webpage"

                    End If
            End Select

        Else
            ' The original attributes are saved in fa and the file is made Normal, which clears
            ' read-only, so the converter can open it. If either call fails, the flag stays False
            ' and no restore is attempted later.
            Try
                fa = System.IO.File.GetAttributes(sFile)
                System.IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                bFileAttributesMadeNormal = True
            Catch ex As Exception

            End Try

        End If

        ' Only the pdf branch and the word-processing branch produce output. Every other listed
        ' case, and any unlisted extension, falls straight through to the existence check below.
        Select Case sSourceFileExtension

            ' Aspose.Pdf loads the file and saves it as DOCX. The early Return on error skips the
            ' restore after the Select, so the attributes are restored here first.
            Case "pdf"
                '***************************************************************************************
                GetPDFLicence()

                Dim pdfDoc As Aspose.Pdf.Document = Nothing
                Try
                    pdfDoc = New Aspose.Pdf.Document(sFile)

                    pdfDoc.Save(sToFileName, Aspose.Pdf.SaveFormat.DocX)
                Catch ex As Exception
                    r.Data = ex.Message
                    r.Response = ConverterResponse.unknownerror
                    If bFileAttributesMadeNormal Then RestoreFileAttributes(sFile, fa)
                    Return r
                Finally
                    ' Disposal errors are swallowed so a successful save is not turned into a
                    ' failure.
                    If Not pdfDoc Is Nothing Then
                        Try
                            pdfDoc.Dispose()
                        Catch ex As Exception

                        End Try
                        pdfDoc = Nothing
                    End If

                End Try

            ' Aspose.Words detects the input format on load, so one path covers all of these
            ' extensions, including txt and local html.
            Case "doc", "docx", "docm", "rtf", "odt", "txt", "html", "htm"
                '***************************************************************************************
                r.Action = "Load Word Processing Document"
                GetWordsLicence()

                Dim wpDoc As Aspose.Words.Document = Nothing
                Try

                    wpDoc = New Aspose.Words.Document(sFile)

                    wpDoc.Save(sToFileName, Aspose.Words.SaveFormat.Docx)
                Catch ex As Exception
                    r.Data = ex.Message
                    r.Response = ConverterResponse.unknownerror
                    If bFileAttributesMadeNormal Then RestoreFileAttributes(sFile, fa)
                    Return r
                Finally
                    If Not wpDoc Is Nothing Then
                        wpDoc = Nothing
                    End If
                End Try

            ' These branches are empty: no file is written for these sources.
            Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods"
            Case "csv"

            Case "tsv"


            Case "png", "jpg", "bmp", "jpeg", "jpe", "jif", "g3n", "webp", "tif", "tiff", "gif"

            Case "msg"
            Case "eml"
            Case "xhtml", "mhtml"

            Case "xps", "oxps"
            Case "webpage"

        End Select

        ' The restore happens only after conversion, so the file keeps Normal attributes for the
        ' whole time the converter has it open.
        If bFileAttributesMadeNormal Then
            'these files need to go back to normal
            'also, we don't want them normal until the absolute last second
            'because any second could be a point where something else is tryng to open the file
            'and will fail because it is read only
            Try
                System.IO.File.SetAttributes(sFile, fa)
            Catch ex As Exception

            End Try
        End If


        r.Action = "Check that target file exists after conversion"
        Dim bExists As Boolean = False
        Try
            bExists = System.IO.File.Exists(sToFileName)
        Catch ex As Exception
            r.Data = ex.Message
            r.Response = ConverterResponse.unknownerror
            Return r
        End Try
        If bExists = False Then
            r.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            r.Response = ConverterResponse.unknownerror
            Return r
        End If

        r.Action = ""

        r.Data = ""

        r.ConvertedFile = sToFileName
        Return r

    End Function

    ''' <summary>
    ''' Builds a DOCX directly from a string. String.Empty is passed as the source because there is
    ''' no input file.
    ''' </summary>
    Public Shared Function CreatePlaintextDocx(sPlainText As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult
        Dim r As ConverterResult
        r = PrepareConverter(String.Empty, sToFolder, sToFileName, bOverWriteIfExists, "docx")
        If r.Response <> ConverterResponse.ok Then
            Return r
        End If

        GetWordsLicence()

        Dim wpDoc As Aspose.Words.Document = Nothing
        Try

            wpDoc = New Aspose.Words.Document()
            ' The builder writes into the blank document, so sPlainText becomes the body text.
            Dim newDoc As New Aspose.Words.DocumentBuilder(wpDoc)

            newDoc.Write(sPlainText)
            ' No SaveFormat is given, so Aspose.Words chooses the format from the extension of
            ' sToFileName.
            wpDoc.Save(sToFileName)
        Catch ex As Exception
            r.Data = ex.Message
            r.Response = ConverterResponse.unknownerror
            Return r
        Finally
            'w does not appear to be disposable
            wpDoc = Nothing
        End Try


        r.Action = "Check that target file exists after conversion"
        Dim bExists As Boolean = False
        Try
            bExists = System.IO.File.Exists(sToFileName)
        Catch ex As Exception
            r.Data = ex.Message
            r.Response = ConverterResponse.unknownerror
            Return r
        End Try
        If bExists = False Then
            r.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            r.Response = ConverterResponse.unknownerror
            Return r
        End If

        r.Action = ""

        r.Data = ""

        r.ConvertedFile = sToFileName
        Return r

    End Function

    ''' <summary>
    ''' Errors are swallowed so a failed restore cannot replace the conversion error that the caller
    ''' is about to return.
    ''' </summary>
    Private Shared Sub RestoreFileAttributes(sFile As String, fa As System.IO.FileAttributes)
        Try
            System.IO.File.SetAttributes(sFile, fa)
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
