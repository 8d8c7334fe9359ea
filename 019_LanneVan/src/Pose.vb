' Loads and caches the Aspose product licences shared by the Pose class, warms the converters up
' with a throwaway conversion, and offers PDF checks and password protection. StartInitialise runs
' InitialiseMe on a background task. InitialiseMe applies the eight product licences through the
' Get*Licence routines, each of which reads the shared licence text that GetAsposeLicence decodes
' once. It then converts a one-character text file to DOCX and that result to HTML, deleting the
' files involved. IsInitialised and the IsAspose*Loaded properties report that shared state, while
' IsValidPDF and SetPDFPassword call GetPDFLicence themselves, so they do not depend on
' initialisation having run.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports System.Xml
Imports Aspose.Imaging
Imports Aspose.Imaging.ImageOptions

Partial Public Class Pose

#Region "Constants"

    ''' <summary>
    ''' RTF shown in place of a preview when a document cannot be converted: a large-font heading,
    ''' then a "Reason:" line ending in the %01 marker, with the font dropping from size 40 to 22
    ''' half-points (20pt to 11pt) after it.
    ''' </summary>
    Private Const msUnableToConvertDocument As String = "{\rtf1\ansi\ansicpg1252\deff0\nouicompat\deflang1033{\fonttbl{\f0\fnil\fcharset0 Calibri;}}" & vbCrLf & "{\*\generator Riched20 10.0.22000}\viewkind4\uc1 " & vbCrLf & "\pard\ri-22\sa200\sl276\slmult1\f0\fs40\lang9 Cannot convert document for\line Preview or inclusion in Briefs\par" & vbCrLf & vbCrLf & "\pard\sa200\sl276\slmult1\par" & vbCrLf & "Reason: \line %01\fs22\par" & vbCrLf & "}"

#End Region

#Region "Events"

    Public Shared Event AsposeHangOccurred As AsposeHangOccurredEventHandler


    ''' <summary>
    ''' Computed on first read and cached, with 0 meaning not yet computed: a 64-bit process gets
    ''' 300 and a 32-bit one gets 150.
    ''' </summary>
    Public Shared ReadOnly Property MaxResolution() As Double
        Get

            ' Based on available memory
            If mdMaxResolution = 0 Then
                If Environment.Is64BitProcess Then
                    mdMaxResolution = 300 ' 300; High memory
                Else
                    mdMaxResolution = 150 ' 150
                End If
            End If

            Return mdMaxResolution

        End Get
    End Property

    ''' <summary>
    ''' Resolved once. It starts from the system temp path and tries to create a LanneVanTemp
    ''' subfolder, pointing at it only if the folder exists afterwards. Whatever value results is
    ''' cached, so a failed folder creation is never retried and later calls keep returning the temp
    ''' root.
    ''' </summary>
    Private Shared ReadOnly Property AsposeTemp As String
        Get
            If String.IsNullOrEmpty(msAsposeTemp) Then
                Try
                    msAsposeTemp = IO.Path.GetTempPath
                Catch
                End Try

                If Not IO.Directory.Exists(IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) Then
                    IO.Directory.CreateDirectory(IO.Path.Combine(msAsposeTemp, "LanneVanTemp"))
                End If

                If IO.Directory.Exists(IO.Path.Combine(msAsposeTemp, "LanneVanTemp")) Then
                    msAsposeTemp = IO.Path.Combine(msAsposeTemp, "LanneVanTemp")
                End If
            End If

            Return msAsposeTemp
        End Get
    End Property

    ''' <summary>
    ''' False before StartInitialise has been called and true once the task has finished.
    ''' IsCompleted is also true for a faulted task, so true does not prove that every licence was
    ''' applied.
    ''' </summary>
    Public Shared ReadOnly Property IsInitialised As Boolean
        Get
            If moInitialiseTask Is Nothing Then Return False
            If moInitialiseTask.IsCompleted Then Return True
            Return False
        End Get
    End Property

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Each licence field stays Nothing until its Get*Licence routine assigns it, and the
    ''' IsAspose*Loaded properties only test for non-null.
    ''' </summary>
    Private Shared moAsposePDFLicence As Aspose.Pdf.License = Nothing
    Private Shared moAsposeWordsLicence As Aspose.Words.License = Nothing
    Private Shared moAsposeCellsLicence As Aspose.Cells.License = Nothing
    Private Shared moAsposeEmailLicence As Aspose.Email.License = Nothing
    Private Shared moAsposeHTMLLicence As Aspose.Html.License = Nothing
    Private Shared moAsposeImagingLicence As Aspose.Imaging.License = Nothing
    Private Shared moAsposeOCRLicence As Object = Nothing
    Private Shared moAsposeSlidesLicence As Aspose.Slides.License = Nothing
    Private Shared moAsposeZipLicence As Aspose.Zip.License = Nothing

    ''' <summary>
    ''' Cache of the decoded licence XML; empty means it has not been loaded yet or the last attempt
    ''' failed.
    ''' </summary>
    Private Shared msAsposeLicense As String = String.Empty
    Private Shared msAsposeTemp As String = String.Empty

    Private Shared mdMaxResolution As Double = 0

    ''' <summary>
    ''' Nothing until StartInitialise is first called; IsInitialised reads its state.
    ''' </summary>
    Private Shared moInitialiseTask As Task = Nothing

    Private Shared goWordType As System.Type = Nothing

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Each call creates and starts a new task running InitialiseMe and overwrites the previous
    ''' reference, so IsInitialised tracks only the most recent run.
    ''' </summary>
    Public Shared Sub StartInitialise()

        moInitialiseTask = New Task(AddressOf InitialiseMe)
        moInitialiseTask.Start()

    End Sub

    ''' <summary>
    ''' Returns silently when the file is missing, its extension is not .pdf (compared
    ''' case-insensitively), or the password is empty; otherwise it encrypts the file in place.
    ''' </summary>
    Public Shared Sub SetPDFPassword(sFile As String, sPassword As String)
        Try
            If Not IO.File.Exists(sFile) Then Exit Sub
        Catch : Exit Sub : End Try

        Dim sExt As String = String.Empty
        Try
            sExt = IO.Path.GetExtension(sFile).ToLower
        Catch : Exit Sub : End Try

        If String.IsNullOrEmpty(sExt) Then
        ElseIf sExt <> ".pdf" Then
        ElseIf String.IsNullOrEmpty(sPassword) Then
        Else
            GetPDFLicence()

            Dim oPDF As Aspose.Pdf.Document = Nothing

            Try

                oPDF = New Aspose.Pdf.Document(sFile)

                ' The same string serves as user and owner password, no permission flags are
                ' passed, and AES-256 is the cipher.
                oPDF.Encrypt(sPassword, sPassword, 0, Aspose.Pdf.CryptoAlgorithm.AESx256)

                ' Saves over the source path. Any failure here is passed on to the caller.
                oPDF.Save(sFile)

            Finally

                ' Disposal sits in Finally so the document is released even when Encrypt or Save
                ' throws; any error from Dispose is swallowed so it cannot replace the original
                ' exception.
                If oPDF IsNot Nothing Then
                    Try
                        oPDF.Dispose()
                    Catch
                    End Try
                End If

            End Try
        End If
    End Sub

    ''' <summary>
    ''' These properties report only that the licence object was created, not that SetLicense
    ''' succeeded.
    ''' </summary>
    Public Shared ReadOnly Property IsAsposePDFLoaded() As Boolean
        Get
            If moAsposePDFLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeWordsLoaded() As Boolean
        Get
            If moAsposeWordsLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeCellsLoaded() As Boolean
        Get
            If moAsposeCellsLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeEmailLoaded() As Boolean
        Get
            If moAsposeEmailLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeHTMLLoaded() As Boolean
        Get
            If moAsposeHTMLLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeImagingLoaded() As Boolean
        Get
            If moAsposeImagingLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property


    Public Shared ReadOnly Property IsAsposeSlidesLoaded() As Boolean
        Get
            If moAsposeSlidesLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property IsAsposeZipLoaded() As Boolean
        Get
            If moAsposeZipLicence Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Opening the file with Aspose is the validity test: True means the file exists, ends in .pdf
    ''' and loads, with the password when one is given. DebuggerHidden keeps the debugger from
    ''' breaking inside this method, where load exceptions are expected.
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function IsValidPDF(sFile As String, sPassword As String) As Boolean
        Try
            If Not IO.File.Exists(sFile) Then Return False
        Catch
            Return False
        End Try

        Dim sExt As String = String.Empty
        Try
            sExt = IO.Path.GetExtension(sFile).ToLower
        Catch
            Return False
        End Try

        ' Check it is a pdf
        If String.IsNullOrEmpty(sExt) Then Return False
        If sExt <> ".pdf" Then Return False

        GetPDFLicence()

        Dim oPDF As Aspose.Pdf.Document = Nothing
        ' With no password the file is opened plainly; a protected file then fails to load and the
        ' method returns False, as it does for a wrong password in the other branch.
        If String.IsNullOrEmpty(sPassword) Then

            Try
                oPDF = New Aspose.Pdf.Document(sFile)

            Catch ex As Exception
                ' Return inside Catch still runs the Finally block before leaving.
                Return False
            Finally
                If oPDF IsNot Nothing Then
                    Try
                        oPDF.Dispose()
                    Catch ex2 As Exception

                    End Try
                    oPDF = Nothing
                End If
            End Try
        Else
            Try
                oPDF = New Aspose.Pdf.Document(sFile, sPassword)
            Catch ex As Exception
                Return False
            Finally
                If oPDF IsNot Nothing Then
                    Try
                        oPDF.Dispose()
                    Catch ex2 As Exception

                    End Try
                    oPDF = Nothing
                End If
            End Try
        End If

        ' Reached only when the constructor succeeded; the document has already been disposed.
        Return True

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the cached text when present. Otherwise it decrypts the embedded licence, parses it
    ''' as XML and caches OuterXml. Any failure returns an empty string and leaves the cache empty,
    ''' so the next call tries again.
    ''' </summary>
    Friend Shared Function GetAsposeLicence() As String

        If Not String.IsNullOrEmpty(msAsposeLicense) Then Return msAsposeLicense

        Try
            Dim sEncryptedLicence As String = "<ENCRYPTED_LICENCE_PLACEHOLDER>"
            Dim oXml As New XmlDocument()
            ' LoadXml throws on text that is not well-formed XML, so only parseable text reaches
            ' the cache.
            oXml.LoadXml(Encryption.Decrypt(sEncryptedLicence))
            msAsposeLicense = oXml.OuterXml
            Return msAsposeLicense
        Catch
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Licences are applied first so that the warm-up conversions below run licensed. Every failure
    ''' in the warm-up is swallowed or ends the method early, so it never throws to the task.
    ''' </summary>
    Public Shared Sub InitialiseMe()
        GetPDFLicence()
        GetWordsLicence()
        GetCellsLicence()
        GetEmailLicence()
        GetHTMLLicence()
        GetImageLicence()
        GetSlidesLicence()
        GetZipLicence()

        ' Do an ini convert to get things initialised, then delete it
        Dim sDir As String = String.Empty
        Try
            ' Uses its own PoseIniTmp folder under the system temp path rather than AsposeTemp.
            sDir = IO.Path.Combine(IO.Path.GetTempPath, "PoseIniTmp")
        Catch ex As Exception

        End Try

        Try
            If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
        Catch ex As Exception
        End Try

        Try
            ' Leaving here skips only the warm-up, because the licences have already been applied.
            If Not IO.Directory.Exists(sDir) Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        ' A name built from the current tick count keeps each run from reusing an earlier file
        ' name.
        Dim sTmpFile As String = "ini" & DateTime.Now.Ticks.ToString & ".txt"
        Dim sFile As String = IO.Path.Combine(sDir, sTmpFile)

        Try
            ' Attributes are reset first so that a read-only leftover can be deleted; if removal
            ' fails, the method exits rather than write over it.
            If IO.File.Exists(sFile) Then IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
            IO.File.Delete(sFile)
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            ' A single character gives the converter non-empty input.
            IO.File.WriteAllText(sFile, "x")
        Catch ex As Exception
            Try
                If IO.File.Exists(sFile) Then IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                IO.File.Delete(sFile)
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try

        Try
            ' Chains text to DOCX and then DOCX to HTML so both conversion paths are exercised
            ' once, each output named from a fresh tick value.
            Dim oConv As ConverterResult = ConvertToDocX(sFile, sDir, "ini" & DateTime.Now.Ticks.ToString, True)
            If oConv.Response = ConverterResponse.ok Then
                Try
                    Try
                        If IO.File.Exists(oConv.ConvertedFile) Then

                            ' The HTML stage runs only if the DOCX file exists, and its errors are
                            ' swallowed so the DOCX is still deleted below.
                            Dim oConv2 As ConverterResult = ConvertToHTML(oConv.ConvertedFile, sDir, "ini" & DateTime.Now.Ticks.ToString, True)
                            If oConv2.Response = ConverterResponse.ok Then
                                If IO.File.Exists(oConv2.ConvertedFile) Then IO.File.SetAttributes(oConv2.ConvertedFile, IO.FileAttributes.Normal)
                                IO.File.Delete(oConv2.ConvertedFile)
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    If IO.File.Exists(oConv.ConvertedFile) Then IO.File.SetAttributes(oConv.ConvertedFile, IO.FileAttributes.Normal)
                    IO.File.Delete(oConv.ConvertedFile)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            ' When the chain throws, the source file is removed and the method ends.
            Try
                If IO.File.Exists(sFile) Then IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                IO.File.Delete(sFile)
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try

        ' Final cleanup of the source text file; the PoseIniTmp folder itself is left in place.
        Try
            If IO.File.Exists(sFile) Then IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
            IO.File.Delete(sFile)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing once the field is set. The field is assigned before SetLicense runs, so after a
    ''' SetLicense exception it stays non-null, IsAsposePDFLoaded reports True, and later calls do
    ''' not retry.
    ''' </summary>
    Friend Shared Sub GetPDFLicence()

        If moAsposePDFLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposePDFLicence = New Aspose.Pdf.License()
                moAsposePDFLicence.SetLicense(oStream)

                ' SetLicense has read the stream by this point, so it is closed and disposed here,
                ' and errors while doing so are ignored.
                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Imaging: applied once, with the field set before SetLicense and
    ''' every exception swallowed.
    ''' </summary>
    Friend Shared Sub GetImageLicence()
        If moAsposeImagingLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeImagingLicence = New Aspose.Imaging.License()
                moAsposeImagingLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Words: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetWordsLicence()
        If moAsposeWordsLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeWordsLicence = New Aspose.Words.License()
                moAsposeWordsLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Cells: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetCellsLicence()
        If moAsposeCellsLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeCellsLicence = New Aspose.Cells.License()
                moAsposeCellsLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Email: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetEmailLicence()
        If moAsposeEmailLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeEmailLicence = New Aspose.Email.License()
                moAsposeEmailLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Html: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetHTMLLicence()
        If moAsposeHTMLLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeHTMLLicence = New Aspose.Html.License()
                moAsposeHTMLLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Slides: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetSlidesLicence()
        If moAsposeSlidesLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeSlidesLicence = New Aspose.Slides.License()
                moAsposeSlidesLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for Aspose.Zip: applied once, with the field set before SetLicense and every
    ''' exception swallowed.
    ''' </summary>
    Friend Shared Sub GetZipLicence()
        If moAsposeZipLicence Is Nothing Then
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(GetAsposeLicence())
            Dim oStream As System.IO.MemoryStream = Nothing     ' string to memory stream
            Try
                oStream = New MemoryStream(byteArray)
                moAsposeZipLicence = New Aspose.Zip.License()
                moAsposeZipLicence.SetLicense(oStream)

                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
            Catch

            End Try
        End If
    End Sub


#End Region

End Class
