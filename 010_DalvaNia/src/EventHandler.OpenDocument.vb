Imports System.IO
Imports DalvaNia.BL

Partial Public Class EventHandler

    ''' <summary>
    ''' Opens one document picked in OpenCaseAttachmentsFmw: its current version is copied from the
    ''' case into a fresh temp folder and opened there, a mail in Outlook and any other file with
    ''' the program Windows has for its type.
    ''' </summary>
    Private Shared Sub DoOpenDocument(ByVal oDocument As LorroRix.DocumentToOpen)
        If oDocument Is Nothing OrElse oDocument.TrackReference = 0 Then Exit Sub
        Dim sFile As String = Path.Combine(Globals.CreateATempFolder("", 0), Globals.MakeFilePathEvenSafer(oDocument.FileName))
        Try
            GarlaZo.NetworkSecurity.FileCopy(oDocument.TrackReference, 0, sFile)
        Catch ex As Exception
            Debug.DebugMessage(2, "DoOpenDocument: copy of " & oDocument.TrackReference.ToString & " failed: " & ex.Message)
        End Try
        If Not File.Exists(sFile) Then
            MsgBox("The document " & oDocument.FileName & " could not be fetched from the case.", MsgBoxStyle.Exclamation, "Open Document")
            Exit Sub
        End If
        Select Case Path.GetExtension(sFile).ToLowerInvariant()
            Case ".msg", ".eml"
                OutlookCode.objOutlookApp.Session.OpenSharedItem(sFile).Display()
            Case Else
                Process.Start(sFile)
        End Select
    End Sub
End Class
