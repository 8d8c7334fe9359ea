' Stand-in for KHOCR.exe, the OCR program DocText starts: reads OCRRequest.xml, hands the image to tesseract and writes OCRResponse.xml.
Imports System.IO
Imports System.Xml
Imports LanneVan

''' <summary>
''' Reads %TEMP%\LanneVanTemp\OCRRequest.xml (&lt;OCRRequest imagefile="..."/&gt;) and writes
''' OCRResponse.xml beside it: root Response whose attribute response is a Pose.OCRResponse name;
''' data holds the recognised text for ok, and for unknownerror action names the step that failed
''' and data the details. The recognition is done by tesseract (English), found on the PATH.
''' </summary>
Public Module Program
    Public Function Main() As Integer
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "LanneVanTemp")
        Dim eResponse As Pose.OCRResponse = Pose.OCRResponse.ok
        Dim sAction As String = "Read the request"
        Dim sData As String = String.Empty
        Try
            Dim oXml As New XmlDocument
            oXml.Load(Path.Combine(sFolder, "OCRRequest.xml"))
            Dim sImage As String = CType(oXml.SelectSingleNode("OCRRequest"), XmlElement).GetAttribute("imagefile")
            If String.IsNullOrEmpty(sImage) OrElse Not File.Exists(sImage) Then
                eResponse = Pose.OCRResponse.filenotfound
            Else
                sAction = "Recognise the text"
                sData = Recognise(sImage)
            End If
        Catch ex As Exception
            eResponse = Pose.OCRResponse.unknownerror
            sData = ex.Message
        End Try
        ' XmlWriter keeps the text's line breaks as character references in the attribute.
        Using oWriter As XmlWriter = XmlWriter.Create(Path.Combine(sFolder, "OCRResponse.xml"))
            oWriter.WriteStartElement("Response")
            oWriter.WriteAttributeString("response", eResponse.ToString)
            If eResponse = Pose.OCRResponse.unknownerror Then oWriter.WriteAttributeString("action", sAction)
            oWriter.WriteAttributeString("data", sData)
            oWriter.WriteEndElement()
        End Using
        Return If(eResponse = Pose.OCRResponse.ok, 0, 1)
    End Function

    Private Function Recognise(sImage As String) As String
        Dim oStart As New ProcessStartInfo("tesseract", """" & sImage & """ stdout -l eng") With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(oStart)
            Dim oError As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim sText As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("tesseract: " & oError.Result.Trim)
            Return sText.Replace(ChrW(12), vbLf).Trim
        End Using
    End Function
End Module
