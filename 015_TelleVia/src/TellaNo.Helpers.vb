' Shared TellaNo helpers that build and cache per-user working folders, create and empty scratch
' folders, read case data and supervisor status through DBCode queries, restrict file-name
' characters and route document previews. The three folder properties repeat one build routine and
' store a path in their shared fields only once it is fully built, so a failed build returns an
' empty string and is tried again on the next read. Supervisor status is loaded lazily into
' mnIsSupervisor and mnPrivileges and checked with an HMAC keyed from _hashKey, which GetCK loads.
' DoDockout and DoPreview share moDockedOutPreview: once it exists, previews go to it.
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Windows
Imports GalvoNix

Partial Public Class TellaNo

    ''' <summary>
    ''' The path is cached only once it is built. Any failure returns "" without caching, so the
    ''' next read tries again. The result is LocalApplicationData (or the temp path if that is
    ''' empty)\Evlavel\&lt;GetMyRunName()&gt;\Temp.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            Dim sTempPath As String = ""
            ' A non-empty cached value ends the property at once; an empty cache means no earlier
            ' read built the whole tree.
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If
            ' Local application data is the preferred root; the temp path is used only when that
            ' call fails or yields an empty string.
            Try
                sTempPath = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch oErr0 As Exception
            End Try
            If sTempPath = "" Then
                Try
                    sTempPath = Path.GetTempPath()
                Catch oErr1 As Exception
                End Try
            End If
            Dim bRet As Boolean = False
            If sTempPath = "" Then
                Return ""
            End If
            Try
                ' The trailing separator is dropped so the root has the same shape from either
                ' source, e.g. a temp path ending in \Temp\ becomes ...\Temp before subfolders are
                ' joined.
                If Right(sTempPath, 1) = "\" Then
                    sTempPath = sTempPath.Substring(0, sTempPath.Length - 1)
                End If
            Catch oErr2 As Exception
            End Try
            Try
                ' The root itself is never created here; if it does not exist the property gives
                ' up and returns an empty string without caching.
                bRet = Directory.Exists(sTempPath)
            Catch oErr00 As Exception
            End Try
            If bRet = False Then
                Return ""
            End If
            sTempPath = Path.Combine(sTempPath, "Evlavel")
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError4 As Exception
                Return ""
            End Try
            sTempPath = Path.Combine(sTempPath, GetMyRunName())
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError44 As Exception
                Return ""
            End Try
            sTempPath = Path.Combine(sTempPath, "Temp")
            Try
                If Not Directory.Exists(sTempPath) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError44 As Exception
                Return ""
            End Try
            ' Caching happens only after all three levels exist, so later reads skip every
            ' file-system check.
            msEvlavelTempFolderPath = sTempPath
            Return sTempPath
        End Get
    End Property

    ''' <summary>
    ''' This builds the same tree as EvlavelTempFolderPath but stops one level higher, so the temp
    ''' folder lies inside this folder.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelApplicationFolderPath() As String
        Get
            Dim sTempPath As String = ""
            If Not String.IsNullOrEmpty(msEvlavelApplicationFolderPath) Then
                Return msEvlavelApplicationFolderPath
            End If
            ' Same root choice and trailing-separator trim as EvlavelTempFolderPath, so both
            ' properties agree on the parent folder.
            Try
                sTempPath = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch oErr0 As Exception
            End Try
            If sTempPath = "" Then
                Try
                    sTempPath = Path.GetTempPath()
                Catch oErr1 As Exception
                End Try
            End If
            Dim bRet As Boolean = False
            If sTempPath = "" Then
                Return ""
            End If
            Try
                If Right(sTempPath, 1) = "\" Then
                    sTempPath = sTempPath.Substring(0, sTempPath.Length - 1)
                End If
            Catch oErr2 As Exception
            End Try
            Try
                bRet = Directory.Exists(sTempPath)
            Catch oErr00 As Exception
            End Try
            If bRet = False Then
                Return ""
            End If
            sTempPath = Path.Combine(sTempPath, "Evlavel")
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError4 As Exception
                Return ""
            End Try
            ' This level must match the one built in EvlavelTempFolderPath, or the temp folder
            ' would no longer lie inside this folder.
            sTempPath = Path.Combine(sTempPath, GetMyRunName())
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError44 As Exception
                Return ""
            End Try
            ' Kept in its own cache field, so a failure in one property leaves the other
            ' property's cache alone.
            msEvlavelApplicationFolderPath = sTempPath
            Return sTempPath
        End Get
    End Property

    ''' <summary>
    ''' This folder sits directly under Evlavel, not under the GetMyRunName() folder, and is cached
    ''' once built.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelDocGenFolderPath As String
        Get
            Dim sTempPath As String = ""
            If Not String.IsNullOrEmpty(msEvlavelDocGenFolderPath) Then
                Return msEvlavelDocGenFolderPath
            End If
            Try
                sTempPath = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch oErr0 As Exception
            End Try
            If sTempPath = "" Then
                Try
                    sTempPath = Path.GetTempPath()
                Catch oErr1 As Exception
                End Try
            End If
            Dim bRet As Boolean = False
            If sTempPath = "" Then
                Return ""
            End If
            Try
                If Right(sTempPath, 1) = "\" Then
                    sTempPath = sTempPath.Substring(0, sTempPath.Length - 1)
                End If
            Catch oErr2 As Exception
            End Try
            Try
                bRet = Directory.Exists(sTempPath)
            Catch oErr00 As Exception
            End Try
            If bRet = False Then
                Return ""
            End If
            ' Unlike the two properties above, the second level is a fixed name rather than
            ' GetMyRunName(), so every run name shares this folder.
            sTempPath = Path.Combine(sTempPath, "Evlavel")
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError4 As Exception
                Return ""
            End Try
            sTempPath = Path.Combine(sTempPath, "AzurePrecedents")
            Try
                If Not (Directory.Exists(sTempPath)) Then
                    Directory.CreateDirectory(sTempPath)
                End If
            Catch oError44 As Exception
                Return ""
            End Try
            msEvlavelDocGenFolderPath = sTempPath
            Return sTempPath
        End Get
    End Property

    ' 11-Apr-2014, 5.4.2.8
    Public Shared Function CreateATempFolder(bClear As Boolean) As String
        ' EvlavelTempFolderPath may be an empty string; the clean-up branches below then fail
        ' quietly inside their Try blocks and the function returns an empty string.
        Dim sPath As String = EvlavelTempFolderPath
        Dim sFolder As String

        ' And then clear the standard temp folder, if there is one here...
        If sPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            ' The marker is cut from the path itself so Replace, which matches case exactly, finds
            ' it whatever its casing. Example: ...\AppData\local\Evlavel\X\Temp gives the cap
            ' \local\ and the roaming twin ...\AppData\Roaming\Evlavel\X\Temp.
            Dim sCap As String = sPath.Substring(sPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            Dim sRoamingPath As String = sPath.Replace(sCap, "\Roaming\")
            Try
                If Directory.Exists(sRoamingPath) Then
                    Dim asFolders As String()
                    Dim nThisFolder As Integer
                    Dim nFolders As Integer
                    ' Each subfolder of the roaming twin is removed while files lying directly in
                    ' it stay; one failing subfolder does not stop the rest.
                    asFolders = Directory.GetDirectories(sRoamingPath)
                    nFolders = asFolders.Count
                    For nThisFolder = 0 To nFolders - 1
                        sFolder = asFolders(nThisFolder)
                        Try
                            ClearFolder(sFolder.ToString(), True)
                        Catch oErr0 As Exception
                        End Try
                    Next
                End If
            Catch oError As Exception
            End Try
        End If

        ' With bClear, every existing subfolder of the temp folder, such as folders made by
        ' earlier calls, is deleted before the new one is made.
        If bClear Then
            Try
                Dim asFolders As String()
                Dim nCount As Integer
                Dim nFolder As Integer

                asFolders = Directory.GetDirectories(sPath)
                nCount = asFolders.Count
                For nFolder = 0 To nCount - 1
                    sFolder = asFolders(nFolder)
                    Try
                        ClearFolder(sFolder.ToString(), True)
                    Catch oErr0 As Exception
                    End Try
                Next
            Catch oError As Exception
            End Try
        End If

        ' Checked only after the clean-up steps, which already swallow their own errors when the
        ' path is empty.
        If String.IsNullOrEmpty(sPath) Then Return ""

        ' go with a guid within all this
        sFolder = Path.Combine(sPath, (Guid.NewGuid().ToString().Replace("-", "")))
        Try
            Directory.CreateDirectory(sFolder)
        Catch oError As Exception
            ' Callers get an empty string rather than an exception when the folder cannot be
            ' created.
            Return ""
        End Try
        Return sFolder
    End Function
    Public Shared Sub ClearFolder(sPath As String, bDeleteFolderItself As Boolean)
        ' Clear all files within a folder
        ' If the final parameter = true, the folder is also removed.
        ' If false, the folder is left but the contents are removed
        If Directory.Exists(sPath) = False Then
            Return
        End If
        ' File names are gathered into a list first, and the deletions then walk that list rather
        ' than the live enumeration.
        Dim oFiles As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(sPath)
        Dim oFilesArray As New List(Of String)()
        Dim nCount As Integer = 0
        While nCount < oFiles.Count()
            oFilesArray.Add(oFiles(nCount))
            nCount += 1
        End While

        nCount = 0
        While nCount < oFilesArray.Count
            Try
                Try
                    ' Setting attributes to Normal is tried in its own guard, so a failure there
                    ' still lets the delete be attempted.
                    GarlaZo.NetworkSecurity.FileSetAttributes(oFilesArray(nCount), IO.FileAttributes.Normal)
                Catch
                End Try
                ' Each file is tried on its own; a file that cannot be deleted is skipped and the
                ' loop moves on.
                GarlaZo.NetworkSecurity.DeleteFileHard(oFilesArray(nCount))
            Catch
            End Try
            nCount += 1
        End While

        Dim oDirs As IEnumerable(Of String) = Directory.EnumerateDirectories(sPath)
        Dim oDirsArray As New List(Of String)()
        Dim nCount2 As Integer = 0
        While nCount2 < oDirs.Count()
            oDirsArray.Add(oDirs(nCount2))
            nCount2 += 1
        End While

        nCount2 = 0
        While nCount2 < oDirsArray.Count()
            Try
                ' Subfolders are always cleared and removed whatever bDeleteFolderItself says;
                ' that flag governs only sPath itself.
                ClearFolder(oDirsArray(nCount2), True)
            Catch oErr As Exception
            End Try
            nCount2 += 1
        End While
        Try
            If bDeleteFolderItself = True Then
                ' The recursive delete also sweeps up anything the loops above left behind; if it
                ' fails the folder stays and the error is swallowed.
                System.IO.Directory.Delete(sPath, True)
            End If
        Catch
            'just try again next time around.
        End Try

    End Sub

    Public Shared Sub Discard()

        ' Only the shared moData reference is dropped; no other state is reset here.
        moData = Nothing

    End Sub
    Public Shared Function GetCaseCode(nActionID As Integer) As String
        ' For Integra Precedent support, want to pass the case code...
        Dim sRet As String = String.Empty
        Dim oDs As DataSet = Nothing
        Try
            ' Any query failure leaves oDs Nothing, which the check below treats like an empty
            ' result, so an empty string comes back instead of an exception.
            oDs = DBCode.FillDataSetWithoutTransaction("CCFetchAllDiary", New String() {nActionID.ToString()})
        Catch oError As Exception
        End Try
        If (oDs Is Nothing) OrElse (oDs.Tables Is Nothing) OrElse (oDs.Tables.Count = 0) OrElse (oDs.Tables(0).Rows Is Nothing) _
        OrElse (oDs.Tables(0).Rows.Count = 0) Then
            'SLOG23026 only hit when creating new correspondence records without diaries
            'Or when auto operation executing without diary
        Else
            ' Only the first row's CASECODE is used, even if the query returns several rows for
            ' the action.
            sRet = oDs.Tables(0).Rows(0)("CASECODE")
        End If
        Try
            ' The data set is disposed on both paths, including the empty-result one.
            If oDs IsNot Nothing Then oDs.Dispose()
        Catch

        End Try
        Try
            oDs = Nothing
        Catch

        End Try
        Return sRet
    End Function
    Friend Shared Function GetFileTypeForPreview(sFile As String) As String
        Dim sRet As String = String.Empty
        Try
            ' Example: C:\docs\report.docx gives .docx, then DOCX once the dot is stripped and the
            ' text upper-cased; a name with no extension gives an empty string.
            sRet = IO.Path.GetExtension(sFile)
        Catch

        End Try
        If String.IsNullOrEmpty(sRet) Then
        ElseIf sRet.Substring(0, 1) = "." Then
            sRet = sRet.Substring(1)
        End If
        sRet = sRet.ToUpper()
        'pdf, doc, docx, rtf, xls, etc
        Return sRet
    End Function

    Friend Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        ' sOrg must not be Nothing, since its length is read before anything else.
        Dim nLen As Integer = sOrg.Length()
        Dim nCounter As Integer
        Dim sThisChar As String
        Dim sRet As String = ""

        ' Every character maps to itself or to one underscore, so the result has the same length
        ' as sOrg. Example: Draft: v1/2?.doc becomes Draft_ v1_2_.doc.
        For nCounter = 1 To nLen
            sThisChar = sOrg.Substring(nCounter - 1, 1)
            Select Case True
                Case ((sThisChar >= "a") And (sThisChar <= "z"))
                    sRet = sRet + sThisChar
                Case ((sThisChar >= "A") And (sThisChar <= "Z"))
                    sRet = sRet + sThisChar
                Case ((sThisChar >= "0") And (sThisChar <= "9"))
                    sRet = sRet + sThisChar
                Case (sThisChar = "#")
                    sRet = sRet + sThisChar
                Case (sThisChar = "$")
                    sRet = sRet + sThisChar
                Case (sThisChar = "@")
                    sRet = sRet + sThisChar
                Case (sThisChar = " ")
                    sRet = sRet + sThisChar
                Case (sThisChar = ".")
                    sRet = sRet + sThisChar
                ' This list lets through some punctuation plus accented letters and currency
                ' signs; the separators \ and / and the colon match no case, so a full path
                ' collapses into one name.
                Case ("'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=".IndexOf(sThisChar) > -1)
                    sRet = sRet + sThisChar

                Case Else
                    sRet = sRet + "_"
            End Select
        Next

        MakeFilePathEvenSafer = sRet

    End Function


    Friend Shared Sub GetCaseDetails(sMatter As String, ByRef sClientName As String, ByRef sMatterDescription As String)

        Dim oXML As New System.Xml.XmlDocument
        Dim oSearch As System.Xml.XmlElement
        Dim oAttribute As System.Xml.XmlAttribute

        ' The request is an XML search element carrying the case and a fixed handler of ADM, with
        ' one Field child per wanted value: mat:description and cnt:name.
        oSearch = oXML.CreateElement("search")
        oXML.AppendChild(oSearch)
        oAttribute = oXML.CreateAttribute("case")
        oAttribute.Value = sMatter
        oSearch.Attributes.SetNamedItem(oAttribute)
        oAttribute = oXML.CreateAttribute("handler")
        oAttribute.Value = "ADM"
        oSearch.Attributes.SetNamedItem(oAttribute)

        Dim oField As System.Xml.XmlElement
        oField = oXML.CreateElement("Field")
        oSearch.AppendChild(oField)
        oAttribute = oXML.CreateAttribute("ID")
        oAttribute.Value = "mat:description"
        oField.Attributes.SetNamedItem(oAttribute)

        oField = oXML.CreateElement("Field")
        oSearch.AppendChild(oField)
        oAttribute = oXML.CreateAttribute("ID")
        oAttribute.Value = "cnt:name"
        oField.Attributes.SetNamedItem(oAttribute)

        Dim oData As System.Data.DataSet = Nothing
        Try
            ' The whole XML text is the only parameter; a failing call leaves oData Nothing and
            ' both ByRef outputs untouched.
            oData = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", New String() {oXML.OuterXml})
        Catch
        End Try
        Dim bHasData As Boolean = False
        If oData Is Nothing Then
        Else
            If oData.Tables Is Nothing Then
            ElseIf oData.Tables.Count = 0 Then
            Else
                bHasData = True
            End If
            If bHasData = False Then
                Try
                    oData.Dispose()
                    oData = Nothing
                Catch
                End Try
            Else
                bHasData = False
                ' Each failed shape check disposes the data set and leaves sClientName and
                ' sMatterDescription as the caller passed them. The Prompt column must be present
                ' even though its value is never read.
                If oData.Tables(0).Rows Is Nothing Then
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                ElseIf oData.Tables(0).Rows.Count = 0 Then
                    'success but no rows retrieved
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                ElseIf oData.Tables(0).Columns Is Nothing Then
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                ElseIf oData.Tables(0).Columns.Contains("RetrievalCode") = False Then
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                ElseIf oData.Tables(0).Columns.Contains("Prompt") = False Then
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                ElseIf oData.Tables(0).Columns.Contains("VALUE") = False Then
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                Else
                    For Each oRow As System.Data.DataRow In oData.Tables(0).Rows
                        ' Rows are matched by RetrievalCode; unknown codes are skipped, and if a
                        ' code repeats, the last row wins.
                        Select Case oRow("RetrievalCode")
                            Case "mat:description"
                                sMatterDescription = oRow("VALUE")
                            Case "cnt:name"
                                sClientName = oRow("VALUE")
                            Case Else
                                Continue For
                        End Select
                    Next
                    Try
                        oData.Dispose()
                        oData = Nothing
                    Catch
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' If we havent looked up if we are a supervisor yet, then lookup that value as well
    ''' as our current privileges
    ''' </summary>
    Friend Shared ReadOnly Property IsSupervisor As Boolean
        Get
            ' mnIsSupervisor is a three-state cache: 0 not yet looked up, 1 supervisor, 2 not a
            ' supervisor.
            If mnIsSupervisor = 0 Then
                GetSupervisorStatusAndPrivileges()
            End If
            If mnIsSupervisor = 1 Then
                Return True
            ElseIf mnIsSupervisor = 2 Then
                Return False
            End If
            ' Reached when the lookup left the value at 0, e.g. after an exception in
            ' GetSupervisorStatusAndPrivileges; storing 2 stops the lookup repeating on every
            ' read.
            mnIsSupervisor = 2 ' assume false for now?
            Return False
        End Get
    End Property
    Private Shared Sub GetSupervisorStatusAndPrivileges()
        Try
            Dim oData As DataSet
            ' Queries with msCurrentHandler as the only parameter; a thrown error lands in the
            ' Catch below and leaves both cached fields as they were.
            oData = DBCode.FillDataSetWithoutTransaction("GetHandlerNETLogon", New String() {msCurrentHandler})
            If oData.Tables.Count = 0 Then
                'major failure
                mnIsSupervisor = 2
                mnPrivileges = 0
                Exit Sub
            End If

            Dim sThisSupervisorStatus As String
            Dim nThisPrivileges As Long

            'check for no rows returned - guest login gets no flags
            If oData.Tables(0).Rows.Count = 0 Then
                sThisSupervisorStatus = ""
                nThisPrivileges = 0
            Else
                sThisSupervisorStatus = oData.Tables(0).Rows(0)("Supervisor")
                nThisPrivileges = oData.Tables(0).Rows(0)("BitWiseID")
            End If
            ' The stored Supervisor value is compared with an HMAC of the text Yes keyed by
            ' handler plus Supervisor, so a value matches only for the handler it was made for.
            ' With no rows the empty status cannot equal a Base64 hash, so the privileges stay 0.
            If HashString("Yes", msCurrentHandler & "Supervisor") = sThisSupervisorStatus Then
                mnIsSupervisor = 1
                mnPrivileges = MaxPrivileges 'all flags are set
            Else
                'number does not match, visitor login, reserved for later
                mnIsSupervisor = 2
                mnPrivileges = nThisPrivileges
            End If
        Catch oError As Exception
            'error checking for supervisor status - just assume no and don't haul anything up
        End Try
    End Sub

    Private Shared Function HashString(StringToHash As String, sPrefix As String) As String
        ' UTF-32 makes each character four bytes in both key and message. HMAC-SHA512 yields 64
        ' bytes, so the Base64 result is 88 characters.
        Dim oEncoder As New System.Text.UTF32Encoding()
        ' The key is sPrefix followed by _hashKey, which GetCK fills; stored values match only
        ' when the same key text is used to compute them.
        Dim key As Byte() = oEncoder.GetBytes(sPrefix & _hashKey)
        Dim message As Byte() = oEncoder.GetBytes(StringToHash)
        Dim hashmessage As Byte()

        Dim HMACprovider As New HMACSHA512(key)
        hashmessage = HMACprovider.ComputeHash(message)

        Return System.Convert.ToBase64String(hashmessage)
    End Function
    Private Shared Sub GetCK()
        Dim oData As DataSet = Nothing
        Dim oRowCK As DataRow = Nothing
        Try
            ' Only the first row of the first table is read; any failure, including no rows,
            ' leaves oRowCK Nothing and _hashKey unchanged.
            oData = DBCode.FillDataSetWithoutTransaction("GetCK", New String() {})
            oRowCK = oData.Tables(0).Rows(0)
        Catch oError As Exception

        End Try
        Try
            If oRowCK IsNot Nothing Then
                _hashKey = oRowCK("CK")
                oRowCK = Nothing
            End If
        Catch oError As Exception
        End Try
        Try
            If oData IsNot Nothing Then
                oData.Dispose()
                oData = Nothing
            End If
        Catch oError As Exception
        End Try
    End Sub

    Friend Shared Sub DoDockout(oOwner As System.Windows.Window, oDTG As DocumentToGenerate)
        ' The choice is written to the registry as well as to ShowDockedOutPreview, so it is kept
        ' beyond this call.
        RegCode.GetAppRegistryKey().SetValue("DockOutPreview", "yes")
        ShowDockedOutPreview = "yes"
        If ShowDockedOutPreview = "yes" AndAlso moDockedOutPreview Is Nothing Then
            ' The dialog is built only once, with the document of the first call; later calls
            ' reuse it.
            moDockedOutPreview = New DockedOutPreviewDialog(oDTG)
        End If
        ' The window is never made its own owner, and Show and Refocus run only when the owner
        ' changes, so repeat calls with the same owner do nothing here.
        If (moDockedOutPreview IsNot Nothing) AndAlso (moDockedOutPreview IsNot oOwner) AndAlso (moDockedOutPreview.Owner IsNot oOwner) Then
            moDockedOutPreview.Owner = oOwner
            moDockedOutPreview.Show()
            RaiseEvent Refocus()
        End If
    End Sub
    Friend Shared Sub DoPreview(pvPreview As ZenroTro.PreviewControl, oDTG As DocumentToGenerate)
        ' Once a docked-out window exists it alone takes the document, and the inline control is
        ' not touched.
        If moDockedOutPreview IsNot Nothing Then
            moDockedOutPreview.DTG = oDTG
            Return
        End If
        ' A hidden inline control skips the work entirely; a Nothing document clears it.
        If pvPreview.Visibility = Visibility.Visible Then
            Dim sLogProgress As String
            If oDTG Is Nothing Then
                pvPreview.Clear()
            Else
                sLogProgress = Nothing
                ' UpdatePrecedent runs before previewing, and the preview type comes from the
                ' extension of FilePathUNC, e.g. DOCX.
                UpdatePrecedent(oDTG, sLogProgress)
                pvPreview.PreviewFile(oDTG.Name, oDTG.FilePathUNC, GetFileTypeForPreview(oDTG.FilePathUNC), "", 0)
            End If
        End If
    End Sub
End Class
