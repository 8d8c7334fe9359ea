Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports Xunit

Namespace KHDocTextHandlerTests
    ''' <summary>
    ''' DocText's OCR button (DocText.xaml.vb:430-600, a WPF window) as its files go: it writes
    ''' LanneVanTemp\OCRRequest.xml, starts KHOCR.exe from beside LanneVan's assembly and reads
    ''' OCRResponse.xml.
    ''' </summary>
    Public Class DocTextOCRTests
        ''' <summary>
        ''' Any old OCRResponse.xml is deleted first, so a file left by an earlier run cannot pass
        ''' as this answer. The request is then written, KHOCR.exe runs until it exits, and the
        ''' Response element is read. If the exe writes no response, Load throws.
        ''' </summary>
        Private Shared Function OCR(sImage As String) As XmlElement
            Dim sTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "LanneVanTemp")).FullName
            Dim sResponse As String = Path.Combine(sTemp, "OCRResponse.xml")
            If File.Exists(sResponse) Then File.Delete(sResponse)
            Dim xDoc As New XmlDocument
            ' AppendChild returns the new root, so the attribute lands on it: <OCRRequest
            ' imagefile="..."/>.
            xDoc.AppendChild(xDoc.CreateElement("OCRRequest")).Attributes.SetNamedItem(xDoc.CreateAttribute("imagefile")).Value = sImage
            xDoc.Save(Path.Combine(sTemp, "OCRRequest.xml"))
            Dim sExe As String = Path.Combine(Path.GetDirectoryName(GetType(LanneVan.Pose).Assembly.Location), "KHOCR.exe")
            Using p As Process = Process.Start(sExe)
                p.WaitForExit()
            End Using
            xDoc = New XmlDocument
            xDoc.Load(sResponse)
            Return CType(xDoc.SelectSingleNode("Response"), XmlElement)
        End Function

        <Fact>
        Public Sub OCR_ReadsTextOfImage_MissingImageIsFileNotFound()
            Dim sImage As String = Path.Combine(Path.GetTempPath, "ocr_" & Guid.NewGuid.ToString("N") & ".png")
            ' Large black text on a white 900x260 canvas gives two clear lines to recognise.
            Using oBitmap As New Bitmap(900, 260), g As Graphics = Graphics.FromImage(oBitmap), oFont As New Font(FontFamily.GenericSansSerif, 40)
                g.Clear(Color.White)
                g.DrawString("INVOICE NUMBER 4721" & vbLf & "PAID IN FULL", oFont, Brushes.Black, 20, 30)
                oBitmap.Save(sImage, Imaging.ImageFormat.Png)
            End Using
            Try
                Dim oResponse As XmlElement = OCR(sImage)
                Assert.Equal(LanneVan.Pose.OCRResponse.ok.ToString, oResponse.GetAttribute("response"))
                ' The text must match exactly, including the vbLf that separates the two lines.
                Assert.Equal("INVOICE NUMBER 4721" & vbLf & "PAID IN FULL", oResponse.GetAttribute("data"))
            Finally
                ' Deleting the image in Finally means the next call asks for a file that no longer
                ' exists.
                File.Delete(sImage)
            End Try
            ' The same request path, now pointing at the deleted image, must answer filenotfound.
            Assert.Equal(LanneVan.Pose.OCRResponse.filenotfound.ToString, OCR(sImage).GetAttribute("response"))
        End Sub
    End Class
End Namespace
