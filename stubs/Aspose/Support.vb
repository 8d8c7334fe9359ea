' Stands in for the shared plumbing of the Aspose libraries: LibreOffice (soffice --headless --convert-to) for office formats and a font resolver for PDFsharp.
Imports PdfSharp.Fonts

' The Office stand-in runs LibreOffice the same way, for its hosts' PDF export and SaveAs to another format.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Office")>

Namespace Aspose

    ''' <summary>Runs LibreOffice headless to convert one file into another format.</summary>
    Friend NotInheritable Class Office
        Private Sub New()
        End Sub

        Private Shared ReadOnly moLock As New Object

        Friend Shared ReadOnly Property SofficePath As String
            Get
                For Each s As String In {"/usr/bin/soffice", "/usr/lib/libreoffice/program/soffice", "C:\Program Files\LibreOffice\program\soffice.exe"}
                    If IO.File.Exists(s) Then Return s
                Next
                Return "soffice"
            End Get
        End Property

        ''' <summary>Converts sFile to the format given by sFilter (e.g. "pdf", "docx", "txt:Text") and returns the bytes of the result.</summary>
        Friend Shared Function ConvertToBytes(sFile As String, sFilter As String, Optional sInFilter As String = Nothing) As Byte()
            Dim sExt As String = sFilter.Split(":"c)(0)
            Return ConvertToFiles(sFile, sFilter, sInFilter).First(Function(kv) kv.Key.EndsWith("." & sExt, StringComparison.OrdinalIgnoreCase)).Value
        End Function

        ''' <summary>Converts to HTML and packs the page with the images LibreOffice wrote beside it as one MHTML (multipart/related) file.</summary>
        Friend Shared Function ConvertToMhtml(sFile As String, sHtmlFilter As String) As Byte()
            Dim oFiles As Dictionary(Of String, Byte()) = ConvertToFiles(sFile, sHtmlFilter, Nothing)
            Dim oRelated As New MimeKit.MultipartRelated
            Dim sHtml As String = oFiles.Keys.First(Function(k) k.EndsWith(".html", StringComparison.OrdinalIgnoreCase))
            Dim oRoot As New MimeKit.TextPart("html") With {.Text = Text.Encoding.UTF8.GetString(oFiles(sHtml)), .ContentLocation = New Uri("file:///" & sHtml)}
            oRoot.ContentType.Charset = "utf-8"
            oRelated.Root = oRoot
            For Each kv In oFiles
                If kv.Key = sHtml Then Continue For
                Dim oPart As New MimeKit.MimePart(MimeKit.MimeTypes.GetMimeType(kv.Key)) With {.Content = New MimeKit.MimeContent(New IO.MemoryStream(kv.Value)), .ContentLocation = New Uri("file:///" & kv.Key), .ContentTransferEncoding = MimeKit.ContentEncoding.Base64}
                oRelated.Add(oPart)
            Next
            Dim oMessage As New MimeKit.MimeMessage With {.Body = oRelated}
            Using m As New IO.MemoryStream
                oMessage.WriteTo(m)
                Return m.ToArray
            End Using
        End Function

        ''' <summary>Converts sFile with LibreOffice and returns every file it wrote (name relative to the output folder, bytes).</summary>
        Private Shared Function ConvertToFiles(sFile As String, sFilter As String, sInFilter As String) As Dictionary(Of String, Byte())
            Dim sOutDir As String = IO.Path.Combine(IO.Path.GetTempPath, "aspose-office-" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(sOutDir)
            Try
                Dim sProfile As String = IO.Path.Combine(IO.Path.GetTempPath, "aspose-office-profile")
                Dim sArgs As String = "-env:UserInstallation=" & New Uri(sProfile).AbsoluteUri & " --headless --norestore --nologo"
                If Not String.IsNullOrEmpty(sInFilter) Then sArgs &= " --infilter=""" & sInFilter & """"
                sArgs &= " --convert-to """ & sFilter & """ --outdir """ & sOutDir & """ """ & IO.Path.GetFullPath(sFile) & """"
                Dim oInfo As New ProcessStartInfo(SofficePath, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
                Dim sErr As String
                SyncLock moLock
                    Using p As Process = Process.Start(oInfo)
                        Dim tOut = p.StandardOutput.ReadToEndAsync()
                        Dim tErr = p.StandardError.ReadToEndAsync()
                        If Not p.WaitForExit(180000) Then
                            Try
                                p.Kill()
                            Catch
                            End Try
                            Throw New TimeoutException("LibreOffice did not finish converting " & IO.Path.GetFileName(sFile))
                        End If
                        sErr = tErr.Result & tOut.Result
                    End Using
                End SyncLock
                Dim sExt As String = sFilter.Split(":"c)(0)
                If IO.Directory.GetFiles(sOutDir, "*." & sExt).Length = 0 Then Throw New InvalidOperationException("LibreOffice could not convert " & IO.Path.GetFileName(sFile) & " to " & sExt & ": " & sErr.Trim)
                Dim oFiles As New Dictionary(Of String, Byte())
                For Each s As String In IO.Directory.GetFiles(sOutDir, "*", IO.SearchOption.AllDirectories)
                    oFiles.Add(s.Substring(sOutDir.Length + 1).Replace("\"c, "/"c), IO.File.ReadAllBytes(s))
                Next
                Return oFiles
            Finally
                Try
                    IO.Directory.Delete(sOutDir, True)
                Catch
                End Try
            End Try
        End Function

        Friend Shared Sub Convert(sFile As String, sFilter As String, sOutFile As String, Optional sInFilter As String = Nothing)
            IO.File.WriteAllBytes(sOutFile, ConvertToBytes(sFile, sFilter, sInFilter))
        End Sub

        Friend Shared Sub Convert(sFile As String, sFilter As String, oOut As IO.Stream, Optional sInFilter As String = Nothing)
            Dim ab As Byte() = ConvertToBytes(sFile, sFilter, sInFilter)
            oOut.Write(ab, 0, ab.Length)
        End Sub

        ''' <summary>A temporary file holding the stream's bytes, with the given extension.</summary>
        Friend Shared Function TempFile(oStream As IO.Stream, sExt As String) As String
            Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath, "aspose-" & Guid.NewGuid.ToString("N") & "." & sExt)
            If oStream.CanSeek Then oStream.Position = 0
            Using f As IO.FileStream = IO.File.Create(sFile)
                oStream.CopyTo(f)
            End Using
            Return sFile
        End Function

        Friend Shared Function TempName(sExt As String) As String
            Return IO.Path.Combine(IO.Path.GetTempPath, "aspose-" & Guid.NewGuid.ToString("N") & "." & sExt)
        End Function

        Friend Shared Sub DeleteQuietly(sFile As String)
            Try
                If Not String.IsNullOrEmpty(sFile) AndAlso IO.File.Exists(sFile) Then IO.File.Delete(sFile)
            Catch
            End Try
        End Sub

        Friend Shared Function PdfPageCount(abPdf As Byte()) As Integer
            Using d = UglyToad.PdfPig.PdfDocument.Open(abPdf)
                Return d.NumberOfPages
            End Using
        End Function
    End Class

    ''' <summary>Finds TrueType fonts for PDFsharp in the system font folders; unknown families fall back to a sans-serif face.</summary>
    Friend Class SystemFontResolver
        Implements IFontResolver

        Private Shared ReadOnly moFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared mbReady As Boolean

        Friend Shared Sub Install()
            SyncLock moFiles
                If mbReady Then Return
                mbReady = True
                For Each sDir As String In {"/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
                    If String.IsNullOrEmpty(sDir) OrElse Not IO.Directory.Exists(sDir) Then Continue For
                    For Each sFile As String In IO.Directory.GetFiles(sDir, "*.ttf", IO.SearchOption.AllDirectories)
                        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
                        If Not moFiles.ContainsKey(sName) Then moFiles.Add(sName, sFile)
                    Next
                Next
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New SystemFontResolver
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim sBase As String = familyName.Replace(" ", "")
            Dim sStyle As String = If(isBold, "Bold", "") & If(isItalic, "Italic", "")
            For Each sTry As String In {sBase & "-" & sStyle, sBase & sStyle, sBase & If(isBold, "bd", "") & If(isItalic, "i", ""), sBase & "-Regular", sBase}
                If sTry.EndsWith("-") Then Continue For
                If moFiles.ContainsKey(sTry) Then Return New FontResolverInfo(sTry)
            Next
            Dim sFallback As String = "DejaVuSans" & If(isBold AndAlso isItalic, "-BoldOblique", If(isBold, "-Bold", If(isItalic, "-Oblique", "")))
            If moFiles.ContainsKey(sFallback) Then Return New FontResolverInfo(sFallback)
            For Each sTry As String In {"LiberationSans-Regular", "DejaVuSans", "arial"}
                If moFiles.ContainsKey(sTry) Then Return New FontResolverInfo(sTry, isBold, isItalic)
            Next
            For Each k As String In moFiles.Keys
                Return New FontResolverInfo(k, isBold, isItalic)
            Next
            Return Nothing
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return IO.File.ReadAllBytes(moFiles(faceName))
        End Function
    End Class

End Namespace
