' Converts one file to plain text and returns it in a ConverterResult, choosing the Aspose library
' by the lower-cased extension: PDF and XPS through Aspose.Pdf's TextAbsorber, word-processing
' files through Aspose.Words, spreadsheets through Aspose.Cells, and mail messages through
' Aspose.Email. PrepareConverter must answer ok before any branch runs. The spreadsheet and email
' branches write intermediate files with fixed names (wip.csv, wip.docx, wip.pdf) in
' Pose.AsposeTemp, delete any earlier copy first, and may call ConvertToText again on that file so
' a later branch finishes the job.
Imports System.IO
Imports System.Text
Imports System.Threading

Imports Aspose.Pdf.Text

Partial Public Class Pose

	Public Shared Function ConvertToText(sFile As String) As ConverterResult

		Dim res As New ConverterResult

		' Any non-ok response from PrepareConverter is returned as it stands; the empty-name check
		' comes after, so PrepareConverter also sees an empty or null sFile.
		res = PrepareConverter(sFile, "", "", False, "")
		If res.Response <> ConverterResponse.ok Then
			Return res
		End If

		If String.IsNullOrEmpty(sFile) Then
			res = New ConverterResult
			res.Response = ConverterResponse.filenotfound
			Return res
		End If

		' The extension is stored without its dot and in lower case, so "Report.PDF" gives "pdf";
		' a name without an extension gives "", which matches no branch except through the web
		' rule below.
		Dim ext As String = Path.GetExtension(sFile)
		If Not String.IsNullOrEmpty(ext) Then
			ext = (ext.Substring(1)).ToLower()
		End If

		Dim sProtocol As String = ""
		' Addresses that begin with http or https and end in an HTML-like extension, or in none,
		' are relabelled "webpage". Other addresses keep their extension, so one ending in .pdf
		' still goes to the pdf branch.
		If sFile.ToLower().StartsWith("http") Then
			' parse protocol
			sProtocol = ext
			Select Case sProtocol
				Case "html", "htm", "xhtml", "mhtml", ""
					If sFile.ToLower.IndexOf("http://") = 0 Then
						ext = "webpage"
					ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
						ext = "webpage"
					End If
			End Select
		End If

		Select Case ext

			Case "pdf"
				'https://docs.aspose.com/pdf/net/convert-pdf-to-text/
				Dim threadPDF As Aspose.Pdf.Document
				GetPDFLicence()
				GetWordsLicence()

				' First time: Catch the weirdness in PDFs
				' We may need to come back to this and check some more examples of PDFs to ensure
				' we have a suitable threading strategy for Aspose.Pdf

				threadPDF = Nothing
				Dim textAbsorber As TextAbsorber = Nothing
				Dim sRet As String = String.Empty
				Dim ct As Thread
				Dim lockPDF As New Object
				Dim gaveUp As Boolean = False

				Try

					' The document loads on a separate STA thread so that a hang can be cut off
					' after 10 seconds. The lock and gaveUp decide who disposes a late result: if
					' the timeout sets gaveUp first, the thread disposes its own document;
					' otherwise the main thread finds and disposes it. Load exceptions are
					' swallowed and leave threadPDF Nothing.
					ct = New Thread(Sub()
										Try
											Dim loadedPDF As New Aspose.Pdf.Document(sFile)
											SyncLock lockPDF
												If gaveUp Then
													loadedPDF.Dispose()
												Else
													threadPDF = loadedPDF
												End If
											End SyncLock
										Catch ex3 As Exception
										End Try
									End Sub)
					ct.SetApartmentState(ApartmentState.STA)
					ct.Start()
					ct.Join(10000)
					' Still alive after the 10000 ms Join means the load is abandoned, and any
					' document already handed over is disposed here.
					If ct.IsAlive Then

						Try
							ct.Abort()
						Catch ex2 As Exception
						End Try
						SyncLock lockPDF
							gaveUp = True
							If threadPDF IsNot Nothing Then
								Try
									threadPDF.Dispose()
								Catch ex2 As Exception
								End Try
							End If
							threadPDF = Nothing
						End SyncLock

					End If
					ct = Nothing

					' A failed or timed-out load is not an error: it returns Response ok with Data
					' "*", which callers must tell apart from real text.
					If threadPDF Is Nothing Then

						sRet = "*"

					Else

						' Create a new instance of the TextAbsorber class to extract the text from the
						' document.
						' Set the TextExtractionOptions.TextFormattingMode Property.
						textAbsorber = New TextAbsorber()
						' Raw mode returns text without layout padding, and shadow text is
						' skipped.
						textAbsorber.ExtractionOptions.FormattingMode = Aspose.Pdf.Text.TextExtractionOptions.TextFormattingMode.Raw
						textAbsorber.TextSearchOptions.IgnoreShadowText = True

						' Visit all the pages in the document so that each page text gets appended to the
						' end of the complete text.

						threadPDF.Pages.Accept(textAbsorber)
						sRet = textAbsorber.Text

					End If

				Catch ex As Exception
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
					Return res
				Finally
					' This Finally also runs on the success path. sRet is already a plain string
					' by then, so disposing the document does not affect the result returned
					' below.
					If textAbsorber IsNot Nothing Then
						Try
							textAbsorber = Nothing
						Catch ex2 As Exception
						End Try
					End If
					If threadPDF IsNot Nothing Then
						Try
							threadPDF.Dispose()
						Catch ex2 As Exception
						End Try
						threadPDF = Nothing
					End If
				End Try

				Try
					res.Response = ConverterResponse.ok
					res.Data = sRet
					Return res
				Catch ex As Exception
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
					Return res
				End Try

			Case "doc", "docx", "docm", "rtf", "odt", "txt", "csv"
				'https://docs.aspose.com/words/net/convert-word-to-text/
				res.Action = "Load Word Processing Document"
				GetWordsLicence()
				Dim doc As Aspose.Words.Document = Nothing
				Dim stream As Stream = Nothing

				Dim bytes() As Byte
				Dim sRet As String = String.Empty

				Try

					doc = New Aspose.Words.Document(sFile)
					stream = New MemoryStream()

					' Export the document to the TXT format.
					doc.Save(stream, Aspose.Words.SaveFormat.Text)

					' ReDim to Length - 1 gives exactly Length elements; an empty export gives
					' bytes(-1), an empty array, which the first branch handles.
					ReDim bytes(CInt(stream.Length - 1))

					stream.Position = 0
					stream.Read(bytes, 0, CInt(stream.Length))

					' A leading byte mark is stripped before decoding. EF is taken as a three-byte
					' UTF-8 mark, so 10 bytes give smallbytes(6), seven bytes copied from index 3.
					' FE FF (big-endian) and FF FE (little-endian UTF-16) drop two bytes, so 8
					' bytes decode as 6 bytes, three characters. A mark with nothing after it
					' gives an empty string, and anything else is read as UTF-8.
					If bytes.Length = 0 Then
						sRet = String.Empty

					ElseIf bytes(0) = &HEF And bytes.Length < 4 Then
						sRet = String.Empty

					ElseIf bytes(0) = &HEF Then
						Dim smallbytes(bytes.Length - 4) As Byte
						Array.Copy(bytes, 3, smallbytes, 0, smallbytes.Length)
						sRet = Encoding.UTF8.GetString(smallbytes)

					ElseIf bytes(0) = &HFE And bytes(1) = &HFF And bytes.Length < 3 Then
						sRet = String.Empty

					ElseIf bytes(0) = &HFE And bytes(1) = &HFF Then
						Dim smallbytes(bytes.Length - 3) As Byte
						Array.Copy(bytes, 2, smallbytes, 0, smallbytes.Length)
						sRet = Encoding.BigEndianUnicode.GetString(smallbytes)

					ElseIf bytes(0) = &HFF And bytes(1) = &HFE And bytes.Length < 3 Then
						sRet = String.Empty

					ElseIf bytes(0) = &HFF And bytes(1) = &HFE Then
						Dim smallbytes(bytes.Length - 3) As Byte
						Array.Copy(bytes, 2, smallbytes, 0, smallbytes.Length)
						sRet = Encoding.Unicode.GetString(smallbytes)

					Else

						sRet = Encoding.UTF8.GetString(bytes)

					End If


				Catch ex As Exception
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
					Return res
				Finally
					' The memory stream is released on every path. The Words document is only
					' dropped, not disposed.
					If stream IsNot Nothing Then
						Try
							stream.Close()
						Catch ex As Exception
						End Try
						stream.Dispose()
					End If
					If doc IsNot Nothing Then
						doc = Nothing
					End If
				End Try

				Try
					res.Response = ConverterResponse.ok
					res.Data = sRet
					Return res
				Catch ex As Exception
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
					Return res
				End Try


			Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods", "tsv"
				' https://docs.aspose.com/cells/net/convert-excel-to-text/
				' https://docs.aspose.com/cells/net/save-formats/
				' https://docs.aspose.com/cells/net/csv-options/

				res.Action = "Load Spreadsheet Document"
				GetCellsLicence()
				Dim workbook As Aspose.Cells.Workbook = Nothing

				Dim sTmp As String = String.Empty

				' If the file cannot be opened where it is, it is copied to the temp folder as
				' name plus a yyyyMMddHHmmss stamp plus the extension, and that copy is loaded. If
				' the copy also fails, the copy is deleted and the first exception's message is
				' reported.
				Try
					' Instantiate workbook based on existing file
					workbook = New Aspose.Cells.Workbook(sFile)
				Catch exx As Exception
					' 2nd attempt, make a copy of the existing file/wb and try again
					sTmp = Path.Combine(Path.GetTempPath, Path.GetFileNameWithoutExtension(sFile) & Date.Now.ToString("yyyyMMddHHmmss") & Path.GetExtension(sFile))
					Try
						File.Copy(sFile, sTmp, True)
						' Instantiate workbook based on existing file
						workbook = New Aspose.Cells.Workbook(sTmp)
					Catch ex As Exception
						Try
							If File.Exists(sTmp) Then
								File.SetAttributes(sTmp, FileAttributes.Normal)
								File.Delete(sTmp)
							End If
						Catch ex2 As Exception
						End Try
						res.Data = exx.Message
						res.Response = ConverterResponse.unknownerror
						Return res
					End Try
				End Try

				res.Action = "Save Spreadsheet Document as csv"
				' Deleting any old wip.csv first means the File.Exists test below only sees a file
				' written by this Save.
				Dim sCSV As String = Path.Combine(Pose.AsposeTemp, "wip.csv")
				Try
					If File.Exists(sCSV) Then
						File.SetAttributes(sCSV, FileAttributes.Normal)
						File.Delete(sCSV)
					End If
					workbook.Save(sCSV, Aspose.Cells.SaveFormat.CSV)
				Catch ex As Exception
					Try
						If Not String.IsNullOrEmpty(sTmp) AndAlso File.Exists(sTmp) Then
							File.SetAttributes(sTmp, FileAttributes.Normal)
							File.Delete(sTmp)
						End If
					Catch ex2 As Exception
					End Try
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
					Return res
				Finally
					' The workbook is disposed whether or not the CSV save succeeded.
					Try
						If workbook IsNot Nothing Then
							workbook.Dispose()
						End If
					Catch ex As Exception
					End Try
					workbook = Nothing
				End Try

				' If the text cannot be read directly, the CSV is converted again by extension
				' through the word-processing branch. Finally removes the temp copy and wip.csv
				' only after that nested call has returned. If no CSV exists, control falls
				' through to the final Return with PrepareConverter's response.
				If File.Exists(sCSV) Then
					Try
						' may have annoying BOM issues..
						Dim sCSVText As String = File.ReadAllText(sCSV)
						res.Response = ConverterResponse.ok
						res.Data = sCSVText
						Return res
					Catch ex As Exception
						Try
							res = ConvertToText(sCSV)
						Catch ex2 As Exception
						End Try
					Finally
						If Not String.IsNullOrEmpty(sTmp) Then
							Try
								If File.Exists(sTmp) Then
									File.SetAttributes(sTmp, FileAttributes.Normal)
									File.Delete(sTmp)
								End If
							Catch ex As Exception
							End Try
						End If
						Try
							If File.Exists(sCSV) Then
								File.SetAttributes(sCSV, FileAttributes.Normal)
								File.Delete(sCSV)
							End If
						Catch ex As Exception
						End Try
					End Try
				End If


			Case "msg", "eml"
				' https://docs.aspose.com/email/net/convert-email-to-other-format/
				res.Action = "Instantiate Mail Reader"
				GetEmailLicence()
				GetWordsLicence()

				Dim mailMsg As Aspose.Email.MailMessage = Nothing

				' Aspose.Email Save Options
				Dim saveOptions As Aspose.Email.HtmlSaveOptions = Nothing
				Dim htmlStream As MemoryStream = Nothing
				' Aspose.Words
				Dim doc As Aspose.Words.Document = Nothing
				Dim loadOptions As Aspose.Words.Loading.LoadOptions = Nothing

				Try

					' Load an email from disk.
					mailMsg = Aspose.Email.MailMessage.Load(sFile)

					' remove any attachments , may ned to convert them via a form to pdf
					Try
						' Attachments and linked resources are removed one at a time. A failure
						' stops the loop silently, and conversion continues with whatever is left.
						While mailMsg.Attachments.Count > 0
							mailMsg.Attachments.RemoveAt(0)
						End While
					Catch ex As Exception
					End Try

					' remove any linked resources
					Try
						While mailMsg.LinkedResources.Count > 0
							mailMsg.LinkedResources.RemoveAt(0)
						End While
					Catch ex As Exception
					End Try

					' Reading the plain body, clearing the HTML body and writing the plain text
					' back makes the HTML export built from the plain-text body instead of the
					' original HTML markup.
					Dim sPlainBody As String = mailMsg.Body

					mailMsg.IsBodyHtml = False
					mailMsg.SetHtmlBody(String.Empty, False)

					mailMsg.Body = sPlainBody

					' Save as HTML format into memory stream
					' Instantiate HTML save option object.
					saveOptions = New Aspose.Email.HtmlSaveOptions()
					saveOptions.HtmlFormatOptions = CType(67, Aspose.Email.HtmlFormatOptions)

					' Set save type as Html
					saveOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat

					''Create MemoryStream object
					htmlStream = New MemoryStream

					' save to stream
					mailMsg.Save(htmlStream, saveOptions)

					''Create a LoadOptions object
					loadOptions = New Aspose.Words.Loading.LoadOptions

					''Set the LoadFormat to Html
					loadOptions.LoadFormat = Aspose.Words.LoadFormat.Html

					''Create Document object
					doc = New Aspose.Words.Document(htmlStream, loadOptions)

					res.Action = "Save Email as docx or pdf"
					' but if it has graphics? then pdf
					Dim sRtf As String = Path.Combine(Pose.AsposeTemp, "wip.docx")
					Try
						If File.Exists(sRtf) Then
							File.SetAttributes(sRtf, FileAttributes.Normal)
							File.Delete(sRtf)
						End If
						Try
							doc.Save(sRtf, Aspose.Words.SaveFormat.Docx)
						Catch e3 As Exception
							' causes a weird bug where it can't process an image?
							Try
								sRtf = sRtf.Replace("wip.docx", "wip.pdf")
								' hmm, may consider image conversion class
								doc.Save(sRtf, Aspose.Words.SaveFormat.Pdf)
							Catch exx As Exception
								res.Data = exx.Message
								res.Response = ConverterResponse.unknownerror
								Return res
							End Try
						End Try
					Catch ex As Exception
						res.Data = ex.Message
						res.Response = ConverterResponse.unknownerror
						Return res
					End Try

					If File.Exists(sRtf) Then
						Try
							Try
								' The nested call's result replaces res entirely, including its
								' Action. The Finally below deletes the intermediate file after
								' that call has read it, and for the PDF fallback it also deletes
								' any partial wip.docx.
								res = ConvertToText(sRtf)
								Return res
							Catch ex As Exception
							End Try
						Finally
							If File.Exists(sRtf) Then
								Try
									File.SetAttributes(sRtf, FileAttributes.Normal)
									File.Delete(sRtf)
								Catch ex As Exception
								End Try
								If sRtf.IndexOf("wip.pdf") > -1 Then
									sRtf = sRtf.Replace("wip.pdf", "wip.docx")
									If File.Exists(sRtf) Then
										Try
											File.SetAttributes(sRtf, FileAttributes.Normal)
											File.Delete(sRtf)
										Catch ex As Exception
										End Try
									End If
								End If
							End If
						End Try
					End If

				Catch ex As Exception
					' No Return here: the error is recorded and the method reaches the final
					' Return once cleanup has run.
					res.Data = ex.Message
					res.Response = ConverterResponse.unknownerror
				Finally
					If loadOptions IsNot Nothing Then
						loadOptions = Nothing
					End If
					If doc IsNot Nothing Then
						doc = Nothing
					End If
					If htmlStream IsNot Nothing Then
						Try
							htmlStream.Close()
						Catch ex As Exception
						End Try
						Try
							htmlStream.Dispose()
						Catch ex As Exception
						End Try
						htmlStream = Nothing
					End If
					If saveOptions IsNot Nothing Then
						saveOptions = Nothing
					End If
					If mailMsg IsNot Nothing Then
						' Dispose of mail message explicitly
						Try
							mailMsg.Dispose()
						Catch ex As Exception
						End Try
						mailMsg = Nothing
					End If
				End Try

			Case "xps", "oxps"
				'https://docs.aspose.com/pdf/net/convert-xps-to-text/
				res.Action = "Get XPS"
				GetPDFLicence()
				Dim xpsOptions As Aspose.Pdf.XpsLoadOptions = Nothing
				Dim pdfDocument As Aspose.Pdf.Document = Nothing
				' An XPS file loads straight into an Aspose.Pdf document and is read with the same
				' absorber settings as PDF, but without the timed loader thread. Every inner block
				' returns, and the outer Finally disposes the document after the return value has
				' been set.
				Try
					Try
						xpsOptions = New Aspose.Pdf.XpsLoadOptions
					Catch exx As Exception
						res.Data = exx.Message
						res.Response = ConverterResponse.unknownerror
						Return res
					End Try
					Try
						pdfDocument = New Aspose.Pdf.Document(sFile, xpsOptions)
					Catch exy As Exception
						res.Data = exy.Message
						res.Response = ConverterResponse.unknownerror
						Return res
					End Try
					Dim textAbsorber As TextAbsorber = Nothing
					Try
						textAbsorber = New TextAbsorber()
						textAbsorber.ExtractionOptions.FormattingMode = Aspose.Pdf.Text.TextExtractionOptions.TextFormattingMode.Raw
						textAbsorber.TextSearchOptions.IgnoreShadowText = True
						pdfDocument.Pages.Accept(textAbsorber)
						Dim sRet As String = textAbsorber.Text
						res.Response = ConverterResponse.ok
						res.Data = sRet
						Return res
					Catch ex As Exception
						res.Data = ex.Message
						res.Response = ConverterResponse.unknownerror
						Return res
					Finally
						If textAbsorber IsNot Nothing Then
							textAbsorber = Nothing
						End If
					End Try
				Catch ex As Exception
				Finally
					If pdfDocument IsNot Nothing Then
						Try
							pdfDocument.Dispose()
						Catch ex As Exception
						End Try
						pdfDocument = Nothing
					End If
					If xpsOptions IsNot Nothing Then
						xpsOptions = Nothing
					End If
				End Try

			' Images and web pages are not converted. They reach the final Return with the result
			' from PrepareConverter, whose Response is ok.
			Case "png", "jpg", "bmp", "jpeg", "jpe", "jif", "g3n", "webp", "tif", "tiff", "gif"

			Case "webpage", "html", "htm", "xhtml", "mhtml"

		End Select

		' This is reached by unmatched extensions, the image and web cases, a spreadsheet whose
		' CSV was never written or was re-read through the nested call, and email paths that
		' failed or produced no intermediate file.
		Return res

	End Function

End Class
