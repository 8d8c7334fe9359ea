Imports System.Drawing
Imports System.Windows
Imports System.Windows.Input
Imports KHCommonControls
Imports LanneVan
Imports LanneVan.Pose
Imports GarlaZo.NetworkSecurity
Imports Microsoft.Win32

''' <summary>
''' Modal dialog for one file's text, normally shown through GetDocumentText, which first checks
''' whether the stored preferences say to skip asking.
''' </summary>
Public Class DocText

    'We use this to abort the whole process
    Property Cancelled As Boolean = False

    'We send the document text back using this property
    Property DocumentText As String = String.Empty

    'On some machines it takes ages to initialise the pose library every time we open one of these windows
    'we store an integer here so that we dont do it more than once per instance of the application
    '0=Not determined, 1=True, 2=False
    Private Shared mnOCRExeExists As Integer = 0
    ''' <summary>
    ''' Only set when the exe was found, so btnOCR_Click must call OCRExeExists before using it.
    ''' </summary>
    Private Shared msOCRExe As String = String.Empty

    ''' <summary>
    ''' Returns True only when the image is smaller than both minimums, e.g. minimums 100 x 100 with
    ''' an 80 x 120 image gives False because the height is not below 100. A zero minimum, or a file
    ''' that cannot be loaded as a Bitmap, gives False, so the user is still asked.
    ''' </summary>
    Friend Shared Function IgnoreThisImageDueToSize(sFileName As String, nMinWidth As Integer, nMinHeight As Integer) As Boolean
        If nMinWidth = 0 Then Return False
        If nMinHeight = 0 Then Return False
        Dim bmpImage As Bitmap = Nothing
        Try
            'Load the image to read its size
            bmpImage = New Bitmap(sFileName)
            If bmpImage.Width < nMinWidth And bmpImage.Height < nMinHeight Then Return True
        Catch ex As Exception
            'Quash all errors
        Finally
            ' The Finally block runs even after the Return True above, so the Bitmap and its hold
            ' on the file are always released.
            If bmpImage IsNot Nothing Then
                Try
                    bmpImage.Dispose()
                Catch ex As Exception
                End Try
                bmpImage = Nothing
            End If
        End Try
        Return False
    End Function

    Public Sub New(sFile As String, sExtension As String, sVerboseType As String, sDocumentText As String, bShowOptions As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        'Hide the OCR and fetch buttons unless they apply to this file
        btnFetch.Visibility = Visibility.Hidden
        btnOCR.Visibility = Visibility.Hidden
        ' The test is on the operating system, not the process. OCR is offered only here, and only
        ' when KHOCR.exe is found.
        If Environment.Is64BitOperatingSystem = True Then
            'This is the 64 bit version of the product
            Try
                ' Expects the extension in capitals without the dot, as GetDocumentText passes it;
                ' any other form falls to Case Else and shows neither button.
                Select Case sExtension
                    Case "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "WEBP"
                        If OCRExeExists() = True Then btnOCR.Visibility = Visibility.Visible
                    Case "MP3", "MP2", "OGG", "FLAC", "WAV", "3GP", "AVI", "WMV", "MOV", "MP4", "MPG", "MPEG", "SWF", "FLV"
                        'No OCR and no text available
                    Case "DOC", "DOCX", "DOCM", "RTF", "TXT", "PDF", "XLS", "XLSX", "XLSM", "PPT", "PPTX", "PPTM", "XML", "ODT", "WKS", "WPS", "WPD", "EML", "MSG"
                        btnFetch.Visibility = Visibility.Visible
                    Case Else
                        'No OCR and no text available
                End Select
            Catch
                'most un-interested
            End Try
        Else
            'This is the 32 BIT VERSION
            Try
                Select Case sExtension
                    Case "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "WEBP"
                        'Do Not offer an OCR option for 32 BIT versions of the product
                    Case "MP3", "MP2", "OGG", "FLAC", "WAV", "3GP", "AVI", "WMV", "MOV", "MP4", "MPG", "MPEG", "SWF", "FLV"
                        'No OCR and no text available
                    Case "DOC", "DOCX", "DOCM", "RTF", "TXT", "PDF", "XLS", "XLSX", "XLSM", "PPT", "PPTX", "PPTM", "XML", "ODT", "WKS", "WPS", "WPD", "EML", "MSG"
                        btnFetch.Visibility = Visibility.Visible
                    Case Else
                        'No OCR and no text available
                End Select
            Catch
                'most un-interested
            End Try
        End If


        'display the general stuff
        msFile = sFile
        DocumentText = sDocumentText
        tbFile.Text = IO.Path.GetFileName(sFile)
        tbDocumentText.Text = sDocumentText

        'Then possibly hide everything if no options exist
        If bShowOptions = True Then
            'Do not show the fetch option for EVERY document, it clutters the display!!!!
            btnFetch.Visibility = Visibility.Hidden

            tbOptions.Visibility = Visibility.Visible
            tbNoOptions.Visibility = Visibility.Hidden

            'Display the extensions
            rExtension.Text = sExtension
            rExtensionSize.Text = sExtension

            'Display the Verbose type ( 'e.g. 'image' or 'audio'
            rVerbose.Text = sVerboseType
            rVerboseSize.Text = sVerboseType

            'Hide the minimum size options
            gIgnoreExtensionSize.Visibility = Visibility.Hidden
            gIgnoreVerboseSize.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(sVerboseType) = True Then
                'If we cannot do it by type, we certainly cannot do it by extension
                cbIgnoreVerbose.Visibility = Visibility.Hidden
            End If

        Else
            'Set the gui to 'DONT SHOW OPTIONS'
            tbOptions.Visibility = Visibility.Hidden
            tbNoOptions.Visibility = Visibility.Visible
            ' Without options there is no "No text" path, so the cancel button drops the "all"
            ' wording.
            gOptions.Visibility = Visibility.Hidden
            'we cannot possibly cancel this text because the user has never and can never set their preferences for any filename
            btnNoText.Visibility = Visibility.Hidden
            btnCancelText.Text = "Cancel"
        End If

        'Ok, all good now we can try and preview
        pvPreview.PreviewFile(String.Empty, sFile, IO.Path.GetExtension(sFile).Replace(".", ""), String.Empty, 0)


    End Sub

    ''' <summary>
    ''' sDocumentText is left unchanged when the dialog is skipped or cancelled. Checks run in
    ''' order: all files, file type, extension, then image size by type and by extension; any match
    ''' skips the dialog.
    ''' </summary>
    Public Shared Sub GetDocumentText(sFile As String, bShowOptions As Boolean, ByRef sDocumentText As String)
        'We are going to get some document text for the configured item
        'BUT ONLY (in some cases) AFTER A MATCH HAS BEEN ATTEMPTED
        'We only display the window like this if the following conditions are met:
        '    a – (IF ANY) The extension has not been registered
        '    b – (IF ANY) The verbose file type ( image, video etc) has not been registered
        '       c – (IF ANY) The minimum width and height values have NOT been met
        Dim sExtension As String = String.Empty
        Dim sVerboseType As String = String.Empty

        'Get the file extension in CAPITALS
        sExtension = IO.Path.GetExtension(sFile).Replace(".", "").ToUpper

        'Get the file type 
        Select Case sExtension
            Case "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "WEBP"
                sVerboseType = "Image"
            Case "MP3", "MP2", "OGG", "FLAC", "WAV", "3GP"
                sVerboseType = "Audio"
            Case "AVI", "WMV", "MOV", "MP4", "MPG", "MPEG", "SWF", "FLV"
                sVerboseType = "Multimedia"
            Case Else
                sVerboseType = String.Empty
        End Select

        ' With bShowOptions False no stored preference is read and the dialog is always shown.
        If bShowOptions = True Then
            'Check if we have ignore all set
            Dim regReg As RegistryKey = RegCode.GetAppRegistryKey()
            Dim sUserSettingName As String = "DocTALLIgnore"

            'Get any previous response
            Dim sResponse As String = String.Empty
            ' The user setting wins; when it is empty the registry value, or the default, is read
            ' and written back as the user setting, so later calls no longer reach the registry.
            sResponse = SharedProc.GetUserSetting(sUserSettingName)
            If String.IsNullOrEmpty(sResponse) = True Then
                sResponse = regReg.GetValue(sUserSettingName, "False")
                SharedProc.SetUserSetting(sUserSettingName, sResponse)
            End If
            ' The match is exact and case-sensitive; "true" does not count as set.
            If sResponse = "True" Then Exit Sub

            'Yes, check if this file type is to be ignored
            If String.IsNullOrEmpty(sVerboseType) = False Then
                ' For example "DocTImageIgnore" for images, and "DocTJPGIgnore" for the extension
                ' check below.
                sUserSettingName = "DocT" & sVerboseType & "Ignore"
                sResponse = SharedProc.GetUserSetting(sUserSettingName)
                If String.IsNullOrEmpty(sResponse) = True Then
                    sResponse = regReg.GetValue(sUserSettingName, "False")
                    SharedProc.SetUserSetting(sUserSettingName, sResponse)
                End If
                If sResponse = "True" Then Exit Sub
            End If

            'Yes, check if this extension is to be ignored
            sUserSettingName = "DocT" & sExtension & "Ignore"
            sResponse = SharedProc.GetUserSetting(sUserSettingName)
            If String.IsNullOrEmpty(sResponse) = True Then
                sResponse = regReg.GetValue(sUserSettingName, "False")
                SharedProc.SetUserSetting(sUserSettingName, sResponse)
            End If
            If sResponse = "True" Then Exit Sub

            'We can now check the size options against images
            If sVerboseType = "Image" Then
                'We can hide this dialog if the minimum file width and height is set
                Dim nMinWidth As Integer = 0
                Dim nMinHeight As Integer = 0

                'First do the general file type
                Dim sReadVal As String = String.Empty
                Try
                    'Get the minimum width
                    sUserSettingName = "DocT" & sVerboseType & "MinWidth"
                    sReadVal = SharedProc.GetUserSetting(sUserSettingName)
                    If String.IsNullOrEmpty(sReadVal) = True Then
                        sReadVal = regReg.GetValue(sUserSettingName, "0")
                        SharedProc.SetUserSetting(sUserSettingName, sReadVal)
                    End If
                    If Integer.TryParse(sReadVal, nMinWidth) = False Then nMinWidth = 0
                Catch
                    'Not interested
                End Try
                Try
                    'Get the minimum height
                    sUserSettingName = "DocT" & sVerboseType & "MinHeight"
                    sReadVal = SharedProc.GetUserSetting(sUserSettingName)
                    If String.IsNullOrEmpty(sReadVal) = True Then
                        sReadVal = regReg.GetValue(sUserSettingName, "0")
                        SharedProc.SetUserSetting(sUserSettingName, sReadVal)
                    End If
                    If Integer.TryParse(sReadVal, nMinHeight) = False Then nMinHeight = 0
                Catch
                    'Not interested
                End Try
                'Can we auto Ignore this image due to size?
                If nMinWidth > 0 And nMinHeight > 0 Then
                    If IgnoreThisImageDueToSize(sFile, nMinWidth, nMinHeight) = True Then Exit Sub
                End If

                'Now do the specific extension
                nMinWidth = 0
                nMinHeight = 0
                Try
                    'Get the minimum width
                    sUserSettingName = "DocT" & sExtension & "MinWidth"
                    sReadVal = SharedProc.GetUserSetting(sUserSettingName)
                    If String.IsNullOrEmpty(sReadVal) = True Then
                        sReadVal = regReg.GetValue(sUserSettingName, "0")
                        SharedProc.SetUserSetting(sUserSettingName, sReadVal)
                    End If
                    If Integer.TryParse(sReadVal, nMinWidth) = False Then nMinWidth = 0
                Catch
                    'Not interested
                End Try
                Try
                    'Get the minimum height
                    sUserSettingName = "DocT" & sExtension & "MinHeight"
                    sReadVal = SharedProc.GetUserSetting(sUserSettingName)
                    If String.IsNullOrEmpty(sReadVal) = True Then
                        sReadVal = regReg.GetValue(sUserSettingName, "0")
                        SharedProc.SetUserSetting(sUserSettingName, sReadVal)
                    End If
                    If Integer.TryParse(sReadVal, nMinHeight) = False Then nMinHeight = 0
                Catch
                    'Not interested
                End Try
                'Can we auto Ignore this image due to size?
                If nMinWidth > 0 And nMinHeight > 0 Then
                    If IgnoreThisImageDueToSize(sFile, nMinWidth, nMinHeight) = True Then Exit Sub
                End If

            End If

        End If

        'OK, so we HAVE to know the text for this file!

        Dim oDocTextDialog As DocText = New DocText(sFile, sExtension, sVerboseType, sDocumentText, bShowOptions)
        oDocTextDialog.ShowDialog()
        ' Cancelled is False after Save and also when the window is closed with its close button;
        ' in that case DocumentText still holds the text passed in.
        If oDocTextDialog.Cancelled = False Then sDocumentText = oDocTextDialog.DocumentText
        oDocTextDialog = Nothing

    End Sub

    ''' <summary>
    ''' The keys built here must match those read in GetDocumentText; rExtension holds the
    ''' capitalised extension. Every flag is written as True or False, so unticking a box clears an
    ''' earlier choice.
    ''' </summary>
    Private Sub SaveOptions()
        'Now, if appropriate, we have to save the user settings set by the buttons pressed
        Dim oSub As RegistryKey = RegCode.GetAppRegistryKey()
        If cbIgnoreAll.IsChecked = True Then
            SharedProc.SetUserSetting("DocTALLIgnore", "True")
        Else
            SharedProc.SetUserSetting("DocTALLIgnore", "False")
        End If
        If cbIgnoreExtension.IsChecked = True Then
            SharedProc.SetUserSetting("DocT" & rExtension.Text & "Ignore", "True")
        Else
            SharedProc.SetUserSetting("DocT" & rExtension.Text & "Ignore", "False")
        End If
        If cbIgnoreVerbose.IsChecked = True Then
            SharedProc.SetUserSetting("DocT" & rVerbose.Text & "Ignore", "True")
        Else
            SharedProc.SetUserSetting("DocT" & rVerbose.Text & "Ignore", "False")
        End If

        'Ignore file size at the moment, nothing to do here!


    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        'Do not abort
        Cancelled = False

        'Save the registry 'ignores'
        SaveOptions()

        'Save the text into the document properly
        DocumentText = tbDocumentText.Text

        'Get outta here....
        Me.Close()

    End Sub

    ''' <summary>
    ''' Keeps the caller's text unchanged, but unlike Cancel still saves the ticked preferences.
    ''' </summary>
    Private Sub btnNoText_Click(sender As Object, e As RoutedEventArgs) Handles btnNoText.Click

        'Abort this document
        Cancelled = True

        'Save the registry 'ignores'
        SaveOptions()

        'Get outta here....
        Me.Close()

    End Sub

    ''' <summary>
    ''' IsCancel on this button means Escape also lands here. Preferences are not saved.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        'Abort everything
        Cancelled = True

        'Get outta here....
        Me.Close()

    End Sub

    Private Shared Function OCRExeExists() As Boolean

        ' The result is cached in a Shared field for the life of the process, so an exe added or
        ' removed later is not noticed until restart.
        If mnOCRExeExists = 0 Then
            'Get the folder of this assembly - which should be the LANNEVAN.EXE FOLDER as well!!!
            Dim sAssemblyLocation As String = String.Empty
            Dim sOCRFolder As String = String.Empty
            Dim sOCRExe As String = String.Empty
            Try
                sAssemblyLocation = Reflection.Assembly.GetExecutingAssembly.Location
                If String.IsNullOrEmpty(sAssemblyLocation) = False Then
                    sAssemblyLocation = System.IO.Path.GetDirectoryName(sAssemblyLocation)
                    If IO.Directory.Exists(sAssemblyLocation) = True Then
                        sOCRFolder = sAssemblyLocation
                        sOCRExe = IO.Path.Combine(sOCRFolder, "KHOCR.exe")
                    End If
                End If
            Catch ex As Exception
                mnOCRExeExists = 2
            End Try

            ' Only reached if finding the folder did not throw. An empty sOCRExe, when the folder
            ' was not found, makes File.Exists return False, so the result is cached as 2.
            If mnOCRExeExists = 0 Then
                Try
                    If IO.File.Exists(sOCRExe) = False Then
                        mnOCRExeExists = 2
                    Else
                        mnOCRExeExists = 1
                        msOCRExe = sOCRExe
                    End If
                Catch ex As Exception
                    mnOCRExeExists = 2
                End Try
            End If
        End If

        If mnOCRExeExists = 1 Then Return True
        Return False
    End Function

    Private Sub btnOCR_Click(sender As Object, e As RoutedEventArgs) Handles btnOCR.Click

        ' The previous cursor is restored in Finally, which also runs on every Exit Sub below.
        Dim cP As Cursor = Mouse.OverrideCursor
        Dim sNewText As String = String.Empty
        Mouse.OverrideCursor = Cursors.Wait

        Try
            If OCRExeExists() = True Then

                'This isfast
                Dim sOCRRequest As String = String.Empty
                Dim sOCRResponse As String = String.Empty
                Try
                    ' Fixed names under the temp folder mean only one request at a time. The
                    ' LanneVanTemp folder is not created here; if it is missing the save below fails
                    ' and the click does nothing.
                    sOCRRequest = IO.Path.Combine(IO.Path.GetTempPath, "LanneVanTemp", "OCRRequest.xml")
                Catch ex As Exception
                    Exit Sub
                End Try

                'Delete the old file if it exists...
                Try
                    If IO.File.Exists(sOCRRequest) = True Then
                        IO.File.Delete(sOCRRequest)
                    End If
                Catch ex As Exception
                    Exit Sub
                End Try

                Try
                    sOCRResponse = IO.Path.Combine(IO.Path.GetTempPath, "LanneVanTemp", "OCRResponse.xml")
                Catch ex As Exception
                    Exit Sub
                End Try

                'Delete the old file if it exists...
                Try
                    ' Deleting the old response first stops a stale result from an earlier run
                    ' being read as this one's.
                    If IO.File.Exists(sOCRResponse) = True Then
                        IO.File.Delete(sOCRResponse)
                    End If
                Catch ex As Exception
                    Exit Sub
                End Try

                'First create the request XML
                Dim xDoc As System.Xml.XmlDocument = Nothing
                Dim xRoot As System.Xml.XmlElement = Nothing
                Dim xAttr As System.Xml.XmlAttribute = Nothing

                Try
                    xDoc = New System.Xml.XmlDocument
                Catch ex As Exception
                    Exit Sub
                End Try

                If xDoc Is Nothing = False Then
                    Try
                        xRoot = xDoc.CreateElement("OCRRequest")
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    If xRoot Is Nothing = False Then
                        Try
                            xDoc.AppendChild(xRoot)
                        Catch ex As Exception
                            Exit Sub
                        End Try

                        xAttr = Nothing

                        'Add the imagefile attribute
                        Try
                            xAttr = xDoc.CreateAttribute("imagefile")
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        Try
                            xAttr.Value = msFile
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        Try
                            xRoot.Attributes.SetNamedItem(xAttr)
                        Catch ex As Exception
                            Exit Sub
                        End Try

                        'Save the file
                        Try
                            ' Produces <OCRRequest imagefile="..."/>, the only input the exe gets.
                            xDoc.Save(sOCRRequest)
                        Catch ex As Exception
                            Exit Sub
                        End Try

                        'Now launch the OCR exe
                        Try
                            ' No arguments are passed; the exe finds the request by its fixed
                            ' path. WaitForExit blocks the UI thread until it ends.
                            Dim p As Process = Process.Start(msOCRExe)
                            Try
                                p.WaitForExit()
                            Catch
                                'No interested
                            End Try
                            Try
                                p.Dispose()
                            Catch
                                'Not interested
                            End Try
                            p = Nothing
                        Catch ex As Exception
                            'not interested
                        End Try

                        'Now whatever the outcome, check the response xml and continue
                        Try
                            ' Any failure from here on ends silently, leaving the text box as it
                            ' was.
                            If IO.File.Exists(sOCRResponse) = False Then Exit Sub
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        xDoc = New System.Xml.XmlDocument
                        Try
                            xDoc.Load(sOCRResponse)
                        Catch
                            Exit Sub
                        End Try
                        Try
                            xRoot = Nothing
                            ' The path is relative to the document node, so the response's root
                            ' element must be named Response.
                            xRoot = xDoc.SelectSingleNode("Response")
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        If xRoot Is Nothing = False Then
                            Try
                                xAttr = Nothing
                                xAttr = xRoot.Attributes.GetNamedItem("response")
                            Catch ex As Exception
                                Exit Sub
                            End Try
                            If xAttr Is Nothing = False Then
                                ' Compared as text against the enum names, case-sensitive; any
                                ' other value does nothing.
                                Select Case xAttr.Value
                                    Case OCRResponse.Ok.ToString
                                        'Get the data....
                                        Try
                                            xAttr = Nothing
                                            xAttr = xRoot.Attributes.GetNamedItem("data")
                                        Catch ex As Exception
                                            Exit Sub
                                        End Try
                                        If xAttr Is Nothing = True Then Exit Sub
                                        ' OCR text replaces the box content without asking, unlike
                                        ' Fetch.
                                        tbDocumentText.Text = xAttr.Value
                                    Case OCRResponse.filetoolarge.ToString
                                        MsgBox("The file is too large, it cannot be processed", MsgBoxStyle.Exclamation, "Cannot OCR this file")
                                    Case OCRResponse.filenotfound.ToString
                                        MsgBox("The file could not be found", MsgBoxStyle.Exclamation, "Cannot OCR this file")
                                    Case OCRResponse.unknownerror.ToString
                                        'get the action - friendly name - generically
                                        Dim sAction As String = String.Empty
                                        Dim sDetailsFoundInXml As String = String.Empty
                                        Try
                                            xAttr = xRoot.Attributes.GetNamedItem("action")
                                            If xAttr Is Nothing = False Then
                                                sAction = xAttr.Value
                                            End If
                                        Catch
                                            'Move on
                                        End Try
                                        Try
                                            xAttr = xRoot.Attributes.GetNamedItem("data")
                                            If xAttr Is Nothing = False Then
                                                sDetailsFoundInXml = xAttr.Value
                                            End If
                                        Catch
                                            'Move on
                                        End Try

                                        MsgBox("An unexpected error occurred while trying to OCR this file:" & vbCrLf &
                                               vbCrLf & "Action: " & sAction & vbCrLf &
                                               sDetailsFoundInXml, MsgBoxStyle.Exclamation, "Cannot OCR this file")

                                End Select

                            End If
                        End If

                    End If
                End If

            End If
        Finally
            'set the cursor back
            Mouse.OverrideCursor = cP
        End Try

    End Sub

    ''' <summary>
    ''' Set in the constructor; both OCR and Fetch read it.
    ''' </summary>
    Dim msFile As String = String.Empty
    Private Sub btnFetch_Click(sender As Object, e As RoutedEventArgs) Handles btnFetch.Click

        'This does not do OCR, but simply resturns the text in the DOCUMENT
        Dim sNewText As String = String.Empty
        Dim oRes As ConverterResult = Nothing
        Try
            ' Converter errors are swallowed so the FileText fallback still runs.
            oRes = ConvertToText(msFile)
        Catch ex As Exception

        End Try

        'Get tthe text
        If oRes IsNot Nothing AndAlso oRes.Response = ConverterResponse.Ok Then
            sNewText = oRes.Data
        End If

        'If that failed, revert to the old legacy option
        If String.IsNullOrEmpty(sNewText) = True Then
            sNewText = FileText(msFile, False)
        End If

        If String.IsNullOrEmpty(sNewText) = False Then
            'Does this new text already exist?
            If tbDocumentText.Text.ToLower.Trim = sNewText.ToLower.Trim Then
                MsgBox("This text has already been retrieved.", MsgBoxStyle.Information, "Nothing to add")
                Exit Sub
            End If

            'If there is text already available, ask the user if they want to add this to the start or end of the existing text
            If String.IsNullOrEmpty(tbDocumentText.Text) = False Then
                ' There is no cancel choice: No replaces the existing text, Yes puts the new text
                ' first with a blank line between.
                If MessageBox.Show("There is already some text stored against this document." & vbCrLf &
                                vbCrLf &
                                "Do you wish to insert the text we retrieved from the document before the text that is already displayed?",
                                "Add document text",
                                MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    'Overwrite
                    tbDocumentText.Text = sNewText
                Else
                    'Insert
                    tbDocumentText.Text = sNewText & vbCrLf & vbCrLf & tbDocumentText.Text
                End If
            Else
                'Otherwise, save the new text as it is
                tbDocumentText.Text = sNewText
            End If
        End If

    End Sub

End Class
