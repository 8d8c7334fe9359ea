' Finds and fills fields in the XML parts of generated documents. For zipped workbook and
' word-processing packages, each relevant part is extracted into a fresh temporary folder and
' handed to its own XMLProcessor. The Insert variants then put changed parts back and save the
' archive over itself. SDLT files go straight to the processor with no archive. Read functions use
' the DocumentToGenerate's TempFile without parse items; Insert functions use its TempGenFile with
' the UDFParsing's ParseItems. The archive functions keep the first exception, skip the remaining
' part steps, release the archive, clear the temporary folder and return that exception rather
' than throwing it.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports GalvoNix
Imports System.IO
Imports LanneVan
Imports System.Xml
Imports System.Runtime.InteropServices
Imports GarlaZo

Partial Public Class TellaNo

    ''' <summary>
    ''' Walks only the shared string table of the workbook archive in oDTG.TempFile. The part is
    ''' extracted into a new temporary folder, and an XMLProcessor with no parse items is run over
    ''' it if the file then exists; nothing is written back. Returns Nothing on success, or the
    ''' first exception raised while opening or processing, after releasing the archive and clearing
    ''' the temporary folder.
    ''' </summary>
    Private Shared Function ReadXlsXRuns(ByVal oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oReturnException As Exception = Nothing
        Dim sZipPath As String = oDTG.TempFile
        Dim sTempPath As String = CreateATempFolder(False)

        Try
            ' A failure to open the archive, such as a missing or non-zip file, is kept and makes
            ' every later step skip straight to cleanup.
            oZip = New ZipFile(sZipPath)
        Catch oEx As Exception
            oReturnException = oEx
        End Try

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("xl\sharedStrings.xml", sTempPath)

                ' The path is rebuilt under the temporary folder with the entry's own folder, so
                ' the part is looked for at sTempPath\xl\sharedStrings.xml; if no file is found
                ' there the processor is not run.
                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    ' The processor is set up by assigning oDTG and sPath before ProcessXMLFields
                    ' is called; a fresh processor is built the same way for every part throughout
                    ' these functions.
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                If Not oZip Is Nothing Then
                    Try
                        ' Errors from Dispose are swallowed by this inner Catch, so releasing the
                        ' archive does not change the returned result.
                        oZip.Dispose()
                    Catch
                    End Try
                    oZip = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        Try
            ' Runs whether or not an exception was recorded, so an archive left open after a
            ' failed step is still released; on the success path oZip is already Nothing and this
            ' does nothing.
            If Not oZip Is Nothing Then
                Try
                    oZip.Dispose()
                Catch
                End Try
                oZip = Nothing
            End If
        Catch oEx As Exception
        End Try

        ' Removes the extracted parts once the archive has been released.
        ClearFolder(sTempPath, True)

        ReadXlsXRuns = oReturnException
    End Function
    ''' <summary>
    ''' Reads the word-processing archive in oDTG.TempFile part by part in a fixed order: the main
    ''' document, numbered headers, numbered footers, then footnotes, endnotes, comments and
    ''' extended comments. Each part found on disk after extraction gets its own XMLProcessor with
    ''' no parse items, and nothing is written back. The first exception stops all later parts and
    ''' is returned; otherwise the result is Nothing.
    ''' </summary>
    Private Shared Function ReadDocXRuns(ByVal oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oReturnException As Exception = Nothing
        Dim sZipPath As String = oDTG.TempFile
        Dim sTempPath As String = CreateATempFolder(False)

        Try
            oZip = New ZipFile(sZipPath)
        Catch oEx As Exception
            oReturnException = oEx
        End Try

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\document.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\document.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                ' Headers are counted from 1 and the loop ends at the first number whose extracted
                ' file is not found, so the numbering must be contiguous. With header1.xml and
                ' header2.xml present, iCount reaches 3, nothing is found and the loop exits after
                ' two parts; with only header1.xml and header3.xml, header3 is never visited.
                Dim iCount As Integer = 1
                Do
                    Dim sMyXMLPath As String = "header" & iCount.ToString & ".xml"

                    oZip.ExtractSelectedEntry("word\" & sMyXMLPath, sTempPath)

                    Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\" & sMyXMLPath)
                    If NetworkSecurity.FileExists(sXMLPath) Then
                        Dim oXMLProc As XMLProcessor = Nothing
                        oXMLProc = New XMLProcessor
                        oXMLProc.oDTG = oDTG
                        oXMLProc.sPath = sXMLPath
                        oXMLProc.ProcessXMLFields()
                        oXMLProc = Nothing
                        iCount += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                ' Footers follow the same contiguous numbering rule as headers, starting again at
                ' 1.
                Dim iCount As Integer = 1
                Do
                    Dim sMyXMLPath As String = "footer" & iCount.ToString & ".xml"

                    oZip.ExtractSelectedEntry("word\" & sMyXMLPath, sTempPath)

                    Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\" & sMyXMLPath)
                    If NetworkSecurity.FileExists(sXMLPath) Then
                        Dim oXMLProc As XMLProcessor = Nothing
                        oXMLProc = New XMLProcessor
                        oXMLProc.oDTG = oDTG
                        oXMLProc.sPath = sXMLPath
                        oXMLProc.ProcessXMLFields()
                        oXMLProc = Nothing
                        iCount += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        ' The remaining single parts are optional. Each is extracted, processed if its file exists
        ' and skipped otherwise; an exception from any of them suppresses the parts after it.
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\footnotes.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\endnotes.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\comments.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\comments.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\commentsExtended.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ProcessXMLFields()
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                If Not oZip Is Nothing Then
                    Try
                        oZip.Dispose()
                    Catch
                    End Try
                    oZip = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        Try
            If Not oZip Is Nothing Then
                Try
                    oZip.Dispose()
                Catch
                End Try
                oZip = Nothing
            End If
        Catch oEx As Exception
        End Try

        ClearFolder(sTempPath, True)

        ReadDocXRuns = oReturnException
    End Function
    ''' <summary>
    ''' Treats oDTG.FilePath as a plain XML file rather than an archive, so there is no extraction
    ''' or temporary folder. Nothing here is inside a Try, so an exception from the processor
    ''' reaches the caller instead of being returned; on normal completion the result is Nothing.
    ''' </summary>
    Private Shared Function ReadSDLTRuns(ByVal oDTG As DocumentToGenerate) As Exception
        Dim oReturnException As Exception = Nothing

        Dim oXMLProc As XMLProcessor = Nothing
        oXMLProc = New XMLProcessor
        oXMLProc.oDTG = oDTG
        oXMLProc.sPath = oDTG.FilePath
        oXMLProc.ProcessXMLFields()
        oXMLProc = Nothing

        ReadSDLTRuns = oReturnException
    End Function

    ''' <summary>
    ''' Applies oParser.ParseItems to the shared string table of the workbook archive at
    ''' oDTG.TempGenFile and saves that archive over itself. The processed part is put back into the
    ''' archive's xl folder only when the processor's Save gives True. The archive is saved only if
    ''' no exception has been recorded.
    ''' </summary>
    Private Shared Function InsertXlsXRuns(ByVal oDTG As DocumentToGenerate, oParser As UDFParsing) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oReturnException As Exception = Nothing
        Dim sZipPath As String = oDTG.TempGenFile
        Dim sTempPath As String = CreateATempFolder(False)

        Try
            oZip = New ZipFile(sZipPath)
        Catch oEx As Exception
            oReturnException = oEx
        End Try

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("xl\sharedStrings.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    ' Setting ParseItems before ProcessXMLFields is what separates this pass from
                    ' ReadXlsXRuns, which runs the processor without it.
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    ' Only a True result from Save sends the edited file back into the archive's
                    ' xl folder; with False the archive keeps its original entry.
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "xl", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                ' Writes the archive back to sZipPath, the file it was opened from, so
                ' oDTG.TempGenFile is changed in place; this is the only save and comes after the
                ' part has been updated.
                oZip.Save(sZipPath)
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                If Not oZip Is Nothing Then
                    Try
                        oZip.Dispose()
                    Catch
                    End Try
                    oZip = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        Try
            If Not oZip Is Nothing Then
                Try
                    oZip.Dispose()
                Catch
                End Try
                oZip = Nothing
            End If
        Catch oEx As Exception
        End Try

        ClearFolder(sTempPath, True)
        InsertXlsXRuns = oReturnException
    End Function
    ''' <summary>
    ''' Rewrites the word-processing archive at oDTG.TempGenFile. The custom properties part is
    ''' first passed through RemovePrecedentProps. Then oParser.ParseItems is applied to the main
    ''' document, numbered headers and footers, footnotes, endnotes, comments and extended comments
    ''' in that order, and each part whose Save gives True is put back. The archive is saved over
    ''' itself once, at the end, and only when no exception was recorded.
    ''' </summary>
    Private Shared Function InsertDocXRuns(ByVal oDTG As DocumentToGenerate, oParser As UDFParsing) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oReturnException As Exception = Nothing
        Dim sZipPath As String = oDTG.TempGenFile
        Dim sTempPath As String = CreateATempFolder(False)

        Try
            oZip = New ZipFile(sZipPath)
        Catch oEx As Exception
            oReturnException = oEx
        End Try

        If oReturnException Is Nothing Then
            Try
                ' The custom properties part gets RemovePrecedentProps instead of
                ' ProcessXMLFields, with no parse items. Its Catch keeps no exception, so a
                ' failure here neither stops the later parts nor shows up in the result.
                oZip.ExtractSelectedEntry("docProps\custom.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "docProps\custom.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.RemovePrecedentProps()
                    If oXMLProc.Save Then
                        ' The part goes back into the docProps folder, the folder the entry was
                        ' extracted from.
                        oZip.UpdateFile(sTempPath, "docProps", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\document.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\document.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        ' Same contiguous numbering rule as when reading: processing stops at the first missing
        ' headerN.xml, and each header found is put back under word only when Save gives True.
        If oReturnException Is Nothing Then
            Try
                Dim iCount As Integer = 1
                Do
                    Dim sMyXMLPath As String = "header" & iCount.ToString & ".xml"

                    oZip.ExtractSelectedEntry("word\" & sMyXMLPath, sTempPath)

                    Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\" & sMyXMLPath)
                    If NetworkSecurity.FileExists(sXMLPath) Then
                        Dim oXMLProc As XMLProcessor = Nothing
                        oXMLProc = New XMLProcessor
                        oXMLProc.oDTG = oDTG
                        oXMLProc.sPath = sXMLPath
                        oXMLProc.ParseItems = oParser.ParseItems
                        oXMLProc.ProcessXMLFields()
                        If oXMLProc.Save Then
                            oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                        End If
                        oXMLProc = Nothing
                        iCount += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        ' Footers are counted from 1 again and stop at the first gap, like headers.
        If oReturnException Is Nothing Then
            Try
                Dim iCount As Integer = 1
                Do
                    Dim sMyXMLPath As String = "footer" & iCount.ToString & ".xml"

                    oZip.ExtractSelectedEntry("word\" & sMyXMLPath, sTempPath)

                    Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\" & sMyXMLPath)
                    If NetworkSecurity.FileExists(sXMLPath) Then
                        Dim oXMLProc As XMLProcessor = Nothing
                        oXMLProc = New XMLProcessor
                        oXMLProc.oDTG = oDTG
                        oXMLProc.sPath = sXMLPath
                        oXMLProc.ParseItems = oParser.ParseItems
                        oXMLProc.ProcessXMLFields()
                        If oXMLProc.Save Then
                            oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                        End If
                        oXMLProc = Nothing
                        iCount += 1
                    Else
                        Exit Do
                    End If
                Loop
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        ' Footnotes, endnotes, comments and extended comments are each optional and handled alike.
        ' An absent part is skipped; an exception from any of them suppresses the later parts and
        ' the save.
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\footnotes.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If
        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\endnotes.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\comments.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\comments.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\commentsExtended.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oXMLProc As XMLProcessor = Nothing
                    oXMLProc = New XMLProcessor
                    oXMLProc.oDTG = oDTG
                    oXMLProc.sPath = sXMLPath
                    oXMLProc.ParseItems = oParser.ParseItems
                    oXMLProc.ProcessXMLFields()
                    If oXMLProc.Save Then
                        oZip.UpdateFile(sTempPath, "word", System.IO.Path.GetFileName(sXMLPath))
                    End If
                    oXMLProc = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                ' The single save of the rewritten archive happens only after every step above
                ' that records exceptions has succeeded; otherwise the recorded exception is
                ' returned and no save is attempted.
                oZip.Save(sZipPath)
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        If oReturnException Is Nothing Then
            Try
                If Not oZip Is Nothing Then
                    Try
                        oZip.Dispose()
                    Catch
                    End Try
                    oZip = Nothing
                End If
            Catch oEx As Exception
                oReturnException = oEx
            End Try
        End If

        Try
            If Not oZip Is Nothing Then
                Try
                    oZip.Dispose()
                Catch
                End Try
                oZip = Nothing
            End If
        Catch oEx As Exception
        End Try

        ClearFolder(sTempPath, True)
        InsertDocXRuns = oReturnException
    End Function
    ''' <summary>
    ''' Processes the SDLT file at oDTG.TempGenFile directly with oParser.ParseItems and then calls
    ''' Save without checking its result, so there is no conditional write-back as in the archive
    ''' variants. With no Try, exceptions reach the caller, and the returned value is Nothing
    ''' whenever the function completes.
    ''' </summary>
    Private Shared Function InsertSDLTRuns(ByVal oDTG As DocumentToGenerate, oParser As UDFParsing) As Exception
        Dim oReturnException As Exception = Nothing
        Dim oXMLProc As XMLProcessor = Nothing
        oXMLProc = New XMLProcessor
        oXMLProc.oDTG = oDTG
        oXMLProc.sPath = oDTG.TempGenFile
        oXMLProc.ParseItems = oParser.ParseItems
        oXMLProc.ProcessXMLFields()
        oXMLProc.Save()
        oXMLProc = Nothing

        InsertSDLTRuns = oReturnException
    End Function

    ''' <summary>
    ''' Fills sResult with the text of the word-processing file at sPath. The converter is tried
    ''' first; only if it throws or answers anything other than ok does the function open the
    ''' archive itself and rebuild the text from document.xml. Returns Nothing, or the first
    ''' exception from that second path; if that path fails partway, sResult can hold partial text.
    ''' </summary>
    Friend Shared Function ReadPlainTextDocX(ByVal sPath As String, ByRef sResult As String) As Exception
        Dim oReturnException As Exception = Nothing
        Dim oResult As LanneVan.ConverterResult
        Try
            oResult = Pose.ConvertToText(sPath)
            ' Any exception from the converter, including while reading Response or Data, is
            ' swallowed by the empty Catch and leads on to the archive path below.
            If oResult.Response = Pose.ConverterResponse.ok Then
                sResult = oResult.Data
                ReadPlainTextDocX = oReturnException
                Exit Function
            End If
        Catch
        End Try

        Dim oZip As ZipFile = Nothing
        Dim oReturnExceptin As Exception = Nothing
        ' Clears whatever sResult held on entry, so the text built below never starts from the
        ' caller's value or converter output.
        sResult = String.Empty

        Dim sTempPath As String = CreateATempFolder(False)

        Try
            oZip = New ZipFile(sPath)
        Catch oEx As Exception
            oReturnExceptin = oEx
        End Try

        If oReturnExceptin Is Nothing Then
            Try
                oZip.ExtractSelectedEntry("word\document.xml", sTempPath)

                Dim sXMLPath As String = System.IO.Path.Combine(sTempPath, "word\document.xml")
                If NetworkSecurity.FileExists(sXMLPath) Then
                    Dim oDocumentXml As New XmlDocument
                    oDocumentXml.Load(sXMLPath)

                    ' The XPath queries resolve the WordprocessingML namespace through this
                    ' manager whatever prefix the file uses. The element-name checks further down
                    ' compare the literal names w:br and w:t, so they expect the w prefix.
                    Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(oDocumentXml.NameTable)
                    nsmgr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")

                    ' Only paragraphs that are direct children of w:body are selected, so
                    ' paragraphs nested inside tables or other containers are not included.
                    For Each oParagraph As XmlElement In oDocumentXml.SelectNodes("w:document/w:body/w:p", nsmgr)
                        ' A CRLF goes between paragraphs but not before the first text. Paragraphs
                        ' A, empty, B give A, CRLF, CRLF, B; leading empty paragraphs add nothing
                        ' because sResult is still empty when they are reached.
                        If Not String.IsNullOrEmpty(sResult) Then
                            sResult &= vbCrLf
                        End If

                        If oParagraph.SelectNodes("w:r", nsmgr).Count > 0 Then
                            For Each oRun As XmlElement In oParagraph.SelectNodes("w:r", nsmgr)

                                ' Within a run only w:br and w:t add anything: w:br adds a CRLF
                                ' and w:t adds its text, while other children such as run
                                ' properties are passed over.
                                For Each oRunChild As XmlElement In oRun.ChildNodes
                                    If oRunChild.Name = "w:br" Then
                                        sResult &= vbCrLf
                                    ElseIf oRunChild.Name = "w:t" Then
                                        If Not oRunChild.ChildNodes Is Nothing Then
                                            If Not oRunChild.ChildNodes.Count = 0 Then
                                                Dim oText As XmlText = Nothing
                                                ' A w:t whose first child is an ordinary text node
                                                ' adds that text unchanged.
                                                oText = TryCast(oRunChild.ChildNodes.Item(0), XmlText)
                                                If Not oText Is Nothing Then
                                                    sResult &= oText.InnerText
                                                Else
                                                    ' Reached when the first child is not an XmlText,
                                                    ' such as whitespace-only content loaded as a
                                                    ' whitespace node. That text is kept only when
                                                    ' xml:space is preserve, compared without regard to
                                                    ' case, and the text is exactly one space; a w:t
                                                    ' holding two spaces adds nothing.
                                                    Dim oAttr As XmlAttribute = Nothing
                                                    Try
                                                        oAttr = oRunChild.Attributes.GetNamedItem("xml:space")
                                                    Catch
                                                    End Try
                                                    If Not oAttr Is Nothing Then
                                                        If oAttr.Value.ToLower = "preserve" Then
                                                            'When oRunChild.InnerText returns " "
                                                            Try
                                                                If oRunChild.InnerText = " " Then
                                                                    sResult &= oRunChild.InnerText
                                                                End If
                                                            Catch
                                                            End Try
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            Catch oEx As Exception
                oReturnExceptin = oEx
            End Try
        End If

        ' Release follows the same pattern as the other archive functions: the block below frees
        ' the archive if an earlier failure left it open, and the temporary folder is cleared
        ' last.
        If oReturnExceptin Is Nothing Then
            Try
                If Not oZip Is Nothing Then
                    Try
                        oZip.Dispose()
                    Catch
                    End Try
                    oZip = Nothing
                End If
            Catch oEx As Exception
                oReturnExceptin = oEx
            End Try
        End If

        Try
            If Not oZip Is Nothing Then
                Try
                    oZip.Dispose()
                Catch
                End Try
                oZip = Nothing
            End If
        Catch oEx As Exception

        End Try

        ClearFolder(sTempPath, True)

        ReadPlainTextDocX = oReturnExceptin
    End Function

    ''' <summary>
    ''' Forwards to the four-argument version with False as the last argument, so callers that do
    ''' not pass that argument get False.
    ''' </summary>
    Private Shared Function ProcessCaseAssociatesForDocumentsToGenerate(ByVal sCaseCode As String, oOwner As System.Windows.Window, oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)
        Return ProcessCaseAssociatesForDocumentsToGenerate(sCaseCode, oOwner, oList, False)
    End Function
End Class
