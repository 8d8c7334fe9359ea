' Records an email attachment against a diary action in the database and returns the storage path
' the database reports for it. SaveEmailAttachments builds the insert statement through
' GetCreateDiaryAttachmentStatement and runs it through
' Globals.CreateDiaryAttachmentFromStatement, retrying up to ten times a second apart. It then
' reads the UNC path and new track reference from the first returned row and, for the main mail
' file, stores its hash. GetCreateDiaryAttachmentStatement chooses between an XML stored procedure
' and a positional statement according to HasCreateDATXML. HasCreateDATXML and HasDATSuccessTable
' each query the database catalog only while their shared flag is 0, then reuse the cached answer.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Threading.Thread
Imports System.Drawing
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Xml
Imports VB = Microsoft.VisualBasic
Imports System.IO

Namespace BL
Partial Friend Class OutlookCode
#Region "Methods to handle attachments"
    Private Shared ReadOnly Property HasCreateDATXML As Boolean
        Get
            ' The flag has three states: 0 means not yet checked, 1 means checked and absent or
            ' the check failed, and 2 means the procedure exists. It is set to 1 before the query,
            ' so a failed check is not repeated and the property reports False from then on.
            If mnHasCreateDATXML = 0 Then
                Dim sSQL As String = "IF EXISTS" & vbCrLf & _
                  "  (SELECT TOP 1 1" & vbCrLf & _
                  "     FROM sys.objects [SO]" & vbCrLf & _
                  "    WHERE [SO].[name] = 'ky_NETSPCreateDiaryAttachmentXML'" & vbCrLf & _
                  "      AND [SO].[type] = 'P')" & vbCrLf & _
                  "  BEGIN" & vbCrLf & _
                  "    SELECT CONVERT(BIT, 1) AS [Exists]" & vbCrLf & _
                  "  END" & vbCrLf & _
                  "ELSE" & vbCrLf & _
                  "  BEGIN" & vbCrLf & _
                  "    SELECT CONVERT(BIT, 0) AS [Exists]" & vbCrLf & _
                  "  END"
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim oDataSet As DataSet = Nothing
                Dim oDataRow As DataRow = Nothing

                ' A new data object is fetched for each check and disposed in the Finally below.
                oKHData = DBManager.GetGalvoNixObject
                mnHasCreateDATXML = 1

                Try
                    ' With no data object, oDataSet stays Nothing and the row lookup throws. The
                    ' empty Catch swallows that and any query error, leaving the flag at 1.
                    If oKHData IsNot Nothing Then oDataSet = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                    If oDataSet.Tables(0).Rows(0)("Exists") Then
                        mnHasCreateDATXML = 2
                    End If
                Catch
                Finally
                    ' Each object is disposed inside its own Try, so a failure disposing the
                    ' DataSet does not skip disposing the data object.
                    If oDataSet IsNot Nothing Then
                        Try
                            oDataSet.Dispose()
                        Catch
                        End Try
                        oDataSet = Nothing
                    End If
                    If oKHData IsNot Nothing Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If

                End Try
            End If
            ' Any value other than 2, including 1 after a failed check, reports False.
            If mnHasCreateDATXML = 2 Then Return True Else Return False
        End Get
    End Property

	''' <summary>
	''' Returns a flag to indicate that the DATSuccess table is available in the database
	''' </summary>
	Public Shared ReadOnly Property HasDATSuccessTable() As Boolean
		Get
			' An empty logon handler returns False without touching the flag, so the real check
			' still runs once a handler is set.
			If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
				Return False
			End If
			' Uses the same three-state cache as HasCreateDATXML, but checks for a user table
			' (type 'U') instead of a procedure (type 'P').
			If mnHasDATSuccessTable = 0 Then

				Dim sSQL As String = "IF EXISTS" & vbCrLf & _
				  "  (SELECT TOP 1 1" & vbCrLf & _
				  "     FROM sys.objects [SO]" & vbCrLf & _
				  "    WHERE [SO].[name] = 'DATSuccess'" & vbCrLf & _
				  "      AND [SO].[type] = 'U')" & vbCrLf & _
				  "  BEGIN" & vbCrLf & _
				  "    SELECT CONVERT(BIT, 1) AS [Exists]" & vbCrLf & _
				  "  END" & vbCrLf & _
				  "ELSE" & vbCrLf & _
				  "  BEGIN" & vbCrLf & _
				  "    SELECT CONVERT(BIT, 0) AS [Exists]" & vbCrLf & _
				  "  END"
				Dim oKHData As GalvoNix.KHData = Nothing
				Dim oDataSet As DataSet = Nothing
				Dim oDataRow As DataRow = Nothing

				oKHData = DBManager.GetGalvoNixObject
				mnHasDATSuccessTable = 1

				Try
					' A missing data object or a query error ends in the empty Catch with the flag
					' left at 1.
					If oKHData IsNot Nothing Then oDataSet = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
					If oDataSet.Tables(0).Rows(0)("Exists") Then
						mnHasDATSuccessTable = 2
					End If
				Catch
				Finally
					If oDataSet IsNot Nothing Then
						Try
							oDataSet.Dispose()
						Catch
						End Try
						oDataSet = Nothing
					End If
					If oKHData IsNot Nothing Then
						Try
							oKHData.Dispose()
						Catch
						End Try
						oKHData = Nothing
					End If

				End Try
			End If
			If mnHasDATSuccessTable = 2 Then Return True Else Return False


		End Get
	End Property

    ''' <summary>
    ''' Builds the T-SQL that creates one diary attachment row for the action. When the XML
    ''' procedure exists, it takes the type from the file's extension and reduces sFile to a bare
    ''' name. It then packs every value into attributes of one CreateDiaryAttachment element, which
    ''' is passed as a single string literal.
    ''' </summary>
    Private Shared Function GetCreateDiaryAttachmentStatement(ByVal nActionID As Integer, ByVal sFile As String, ByVal sType As String, ByVal sName As String _
    , ByVal sDocument As String, ByVal sDocClass As String, ByVal dDateEntered As Date, ByVal sEnteredBy As String, ByVal dLastAccessed As Date, ByVal sLastAccessedBy As String _
    , ByVal sSystem As String, ByVal sDictationFile As String, ByVal sSource As String, ByVal sDocFolders As String, ByVal sRecoveryFile As String, ByVal sDocumentText As String) As String

        ' The positional statement takes its dates in local time and receives neither
        ' sRecoveryFile nor sDocumentText. Its argument order places sName and sDocument before
        ' sFile.
        If Not HasCreateDATXML Then
            Return GetSQLStatement("CreateDiaryAttachment", _
            nActionID.ToString, sName, sDocument, sFile, sType, sDocClass _
            , Format(dDateEntered, "yyyyMMdd HH:mm:ss"), sEnteredBy, Format(dLastAccessed, "yyyyMMdd HH:mm:ss") _
            , sLastAccessedBy, sSystem, sDictationFile, sSource, sDocFolders)

        End If

        Dim sXML As String
        Dim sActualType As String
        sActualType = String.Empty

        ' Except for folders, the type comes from the file name rather than from sType. Example:
        ' sFile "C:\Mail\report.PDF" gives ".PDF", trimmed to "PDF"; an sType of "fol" in any
        ' letter case gives "FOL".
        If sType.ToUpper = "FOL" Then
            sActualType = "FOL"
        Else
            Try
                ' If the path cannot be parsed even after MakeFilePathEvenSafer, the type stays
                ' empty.
                sActualType = IO.Path.GetExtension(MakeFilePathEvenSafer(sFile))
            Catch
            End Try

            If Not String.IsNullOrEmpty(sActualType) Then
                ' GetExtension returns the extension with its dot, so the leading dot is removed
                ' here.
                If sActualType.Substring(0, 1) = "." Then
                    sActualType = sActualType.Substring(1)
                End If
            End If
        End If

        Try
            ' Example: "C:\Mail\report.PDF" becomes "report". A name that is only whitespace or
            ' only an extension, such as ".pdf", becomes "(no name)".
            sFile = IO.Path.GetFileNameWithoutExtension(sFile).Trim
            If String.IsNullOrEmpty(sFile) Then
                sFile = "(no name)"
            End If
        Catch
            Try
                ' Manual fallback for when Path rejects the characters: keep the text after the
                ' last backslash, then cut off the dot and extension. Example: "a\b.pdf" with type
                ' "pdf" leaves "b.pdf", and 5 - 1 - 3 = 1 keeps "b".
                If sFile.LastIndexOf("\") > -1 Then
                    sFile = sFile.Substring(sFile.LastIndexOf("\") + 1)
                End If
                If Not String.IsNullOrEmpty(sActualType) Then
                    sFile = sFile.Substring(0, sFile.Length - 1 - sActualType.Length)
                End If
            Catch
                Try
                    ' As a last resort the path is cleaned again; if that also throws, a fixed
                    ' placeholder name is used.
                    sFile = IO.Path.GetFileNameWithoutExtension(MakeFilePathEvenSafer(sFile))
                Catch
                    sFile = "(invalid file Name)"
                End Try
            End Try
        End Try

        ' SetNamedItem replaces any attribute of the same name, so each attribute appears once.
        ' XmlDocument escapes quotes, ampersands and angle brackets in the values when it
        ' serialises them.
        Dim oXMLDoc As New XmlDocument
        Dim oRoot As XmlElement = oXMLDoc.CreateElement("CreateDiaryAttachment")
        Dim oAttribute As XmlAttribute
        oXMLDoc.AppendChild(oRoot)
        oAttribute = oXMLDoc.CreateAttribute("diaryid")
        oAttribute.Value = nActionID.ToString
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("name")
        ' "name" carries sName, "docname" carries sDocument, and "document" carries the bare file
        ' name derived above.
        oAttribute.Value = sName
        oRoot.Attributes.SetNamedItem(oAttribute)


        oAttribute = oXMLDoc.CreateAttribute("docname")
        oAttribute.Value = sDocument
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("document")
        oAttribute.Value = sFile
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("type")
        oAttribute.Value = sActualType
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("docclass")
        oAttribute.Value = sDocClass
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("dateentered")
        ' Both dates pass through Globals.GetUTCTime before formatting, whereas the positional
        ' statement formats them unchanged.
        oAttribute.Value = Format(Globals.GetUTCTime(dDateEntered), "yyyyMMdd HH:mm:ss")
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("enterby")
        oAttribute.Value = sEnteredBy
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("lastaccessed")
        oAttribute.Value = Format(Globals.GetUTCTime(dLastAccessed), "yyyyMMdd HH:mm:ss")
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("lastaccessedby")
        oAttribute.Value = sLastAccessedBy
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("system")
        ' Only "Y" or "y" produces "Y"; an empty value, Nothing or any other text produces "N".
        If String.IsNullOrEmpty(sSystem) Then
            oAttribute.Value = "N"
        ElseIf sSystem.ToUpper = "Y" Then
            oAttribute.Value = "Y"
        Else
            oAttribute.Value = "N"
        End If
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("dictationfile")
        ' Empty, Nothing, "N" or "n" all produce an empty attribute; any other value is passed
        ' through unchanged.
        If String.IsNullOrEmpty(sDictationFile) Then
            oAttribute.Value = String.Empty
        ElseIf sDictationFile.ToUpper = "N" Then
            oAttribute.Value = String.Empty
        Else
            oAttribute.Value = sDictationFile
        End If
        oRoot.Attributes.SetNamedItem(oAttribute)

        oAttribute = oXMLDoc.CreateAttribute("source")
        oAttribute.Value = sSource
        oRoot.Attributes.SetNamedItem(oAttribute)

        ' With no recovery file the recoveryfile attribute is left out entirely instead of being
        ' written empty.
        If Not String.IsNullOrEmpty(sRecoveryFile) Then
            oAttribute = oXMLDoc.CreateAttribute("recoveryfile")
            oAttribute.Value = sRecoveryFile
            oRoot.Attributes.SetNamedItem(oAttribute)
        End If
        If Not String.IsNullOrEmpty(sDocFolders) Then

            Dim oFolderXML As New XmlDocument
            ' Folder XML that cannot be parsed is ignored. The document then has no root, so
            ' SelectSingleNode finds nothing and no selectedfolders element is added.
            Try
                oFolderXML.LoadXml(sDocFolders)
            Catch
            End Try

            Dim oFolderNode As XmlElement = Nothing
            If oFolderXML IsNot Nothing Then
                Try
                    ' Only a root element named selectedfolders matches. Its child nodes are
                    ' copied under a new element of the same name, but its own attributes are not.
                    oFolderNode = oFolderXML.SelectSingleNode("selectedfolders")
                Catch
                End Try
                If oFolderNode IsNot Nothing Then
                    Dim oFolderElement As XmlElement = oXMLDoc.CreateElement("selectedfolders")
                    oRoot.AppendChild(oFolderElement)
                    oFolderElement.InnerXml = oFolderNode.InnerXml
                End If
            End If
        End If

        Try
            If Not String.IsNullOrEmpty(sDocumentText) Then
                Dim oElement As XmlElement = oXMLDoc.CreateElement("documenttext")
                ' InnerText stores the text as character data, so any markup in it is escaped
                ' rather than parsed.
                oElement.InnerText = sDocumentText
                oRoot.AppendChild(oElement)
            End If
        Catch
        End Try

		sXML = oXMLDoc.OuterXml
		' The XML becomes a single-quoted T-SQL literal with each apostrophe doubled, so a name
		' such as O'Neil is sent as O''Neil.
		Return "[dbo].[ky_NETSPCreateDiaryAttachmentXML] '" & sXML.Replace("'", "''") & "'"

	End Function

    ''' <summary>
    ''' saving mail attachments
    ''' </summary>
    ''' <param name="nActionID">Save the action id</param>
    ''' <param name="oMail">Save the current outlook mail item to be saved</param>
    ''' <param name="sAttachmentText">Save the attachment text</param>
    ''' <param name="sRecoveryFile">Save the recovery file</param>
    ''' <returns>check mail is saved or not</returns>
    ''' <remarks>
    ''' This function is used to saving mail attachments
    ''' </remarks>
    Public Shared Function SaveEmailAttachments(ByVal nActionID As Long, ByVal oMail As KHEmail, _
 ByVal oDocFolders As XmlDocument, ByVal sAttachmentText As String, ByRef sRecoveryFile As String) As String

        ' This data object is released in the outer Finally on every path, including the early
        ' returns inside the Try.
        Dim oKHData As GalvoNix.KHData = Nothing

        oKHData = DBManager.GetGalvoNixObject()
        Dim sReturn As String

        ' The incoming string is the recovery file
        Dim sInternalRecover As String = sRecoveryFile ' Gets a copy of the prime value
        ' We will need a recovery path

        Try
            ' From here sRecoveryFile holds the recovery folder. Only sInternalRecover keeps the
            ' caller's value, and only its extension is used, at the end.
            sRecoveryFile = OutlookRecoveryFolder()
        Catch
            sRecoveryFile = String.Empty
        End Try


        Try
            'to save email with subfolders same as the folders created with the matter 
            Dim sFolders As String

			' Nothing becomes an empty string, which GetCreateDiaryAttachmentStatement treats as
			' no folders.
			If oDocFolders Is Nothing Then
				sFolders = ""
			Else
				sFolders = oDocFolders.OuterXml
			End If

			' An action ID of zero or less skips all database work and falls through to the end,
			' returning an empty path and an empty recovery file.
			If nActionID > 0 Then         'nActionID action ID column..
				Dim sDocumentClass As String = "GEN"
				Try
					' An empty document class, or an exception while reading it, leaves the class
					' as "GEN".
					sDocumentClass = CheckString(oMail.DocumentClass)
					If String.IsNullOrEmpty(oMail.DocumentClass) Then sDocumentClass = "GEN"
				Catch
				End Try

                If Not String.IsNullOrEmpty(sRecoveryFile) Then
                    ' The statement receives this timestamped path. The "_", track reference and
                    ' original extension are appended only after the insert succeeds, because the
                    ' track reference comes back from that insert.
                    sRecoveryFile = System.IO.Path.Combine(sRecoveryFile, Date.Now.ToString("yyyyMMddHHmmss"))
                End If

                ' The file argument joins name and type with the type's dots removed: name
                ' "Invoice" and type ".msg" give "Invoice.msg". sName is a single space. CInt
                ' throws for IDs above Integer.MaxValue; that lands in the outer Catch and is only
                ' logged.
                Dim sSQL As String = GetCreateDiaryAttachmentStatement(CInt(nActionID), CheckString(oMail.AttachmentName) & "." & CheckString(oMail.AttachmentType).Replace(".", ""), _
                        CheckString(oMail.AttachmentType), " ", CheckString(oMail.AttachmentName), sDocumentClass, _
                        oMail.MailDate, oMail.Handler, oMail.MailDate, oMail.Handler, _
                       "N", "N", "", sFolders, sRecoveryFile, sAttachmentText)
                Dim oDataSet As DataSet
                Dim oDataRow As DataRow = Nothing
                Dim sPath As String
                Dim nTR As Integer
                oDataSet = Nothing
                Try
                    If oKHData IsNot Nothing Then
                        Try
                            If oDataSet IsNot Nothing Then
                                Try
                                    oDataSet.Dispose()
                                Catch
                                End Try
                            End If
                            oDataSet = Nothing
                            ' First attempt. An exception or a missing first row leaves oDataRow
                            ' as Nothing, which the loop below treats as a failed call.
                            oDataSet = Globals.CreateDiaryAttachmentFromStatement(oKHData, _
                                                                         CInt(nActionID), sSQL)
                        Catch
                            oDataSet = Nothing
                        End Try
                    End If
                    Try
                        oDataRow = Nothing
                        If oDataSet IsNot Nothing Then
                            oDataRow = oDataSet.Tables(0).Rows(0)
                        End If
                    Catch ex As Exception
                        oDataRow = Nothing

                    End Try
                    ' The first call is followed by up to 10 retries, one second apart. A null row
                    ' and a non-zero ErrorCode both use up a retry. When the counter reaches zero
                    ' after a retry, the loop ends without checking that retry's ErrorCode, so
                    ' it is read again after the loop.
                    Dim nCount As Integer = 10
                    Dim sError As String = "0"
                    Do While nCount > 0
                        ' With no row, wait a second and call again. The previous DataSet is
                        ' disposed first, so each attempt gets a fresh one.
                        If oDataRow Is Nothing Then
                            nCount -= 1
                            Try
                                System.Threading.Thread.Yield()
                            Catch
                            End Try
                            Try
                                System.Threading.Thread.Sleep(1000)
                            Catch
                            End Try

                            If oDataSet IsNot Nothing Then
                                Try
                                    oDataSet.Dispose()
                                Catch
                                End Try
                            End If
                            oDataSet = Nothing
                            If oKHData IsNot Nothing Then
                                Try
                                    oDataSet = Globals.CreateDiaryAttachmentFromStatement(oKHData, _
                                                                   CInt(nActionID), sSQL)
                                Catch ex As Exception
                                    oDataSet = Nothing
                                End Try
                            End If
                            oDataRow = Nothing
                            If oDataSet IsNot Nothing Then
                                Try
                                    oDataRow = oDataSet.Tables(0).Rows(0)
                                Catch
                                    oDataRow = Nothing
                                End Try
                            End If
                        Else
                            Try
                                ' An unreadable ErrorCode is treated as "9999", which counts as a
                                ' failure.
                                sError = oDataRow("ErrorCode").ToString
                            Catch
                                sError = "9999"
                            End Try
                            ' ErrorCode "0" means success and ends the loop while keeping the
                            ' current row.
                            If sError = "0" Then
                                nCount = 0
                            Else
                                nCount -= 1
                                Try
                                    System.Threading.Thread.Yield()
                                Catch
                                End Try
                                Try
                                    System.Threading.Thread.Sleep(1000)
                                Catch
                                End Try
                                If oDataSet IsNot Nothing Then
                                    Try
                                        oDataSet.Dispose()
                                    Catch
                                    End Try
                                End If
                                oDataSet = Nothing
                                If oKHData IsNot Nothing Then
                                    Try
                                        oDataSet = Globals.CreateDiaryAttachmentFromStatement(oKHData, _
                                                                       CInt(nActionID), sSQL)
                                    Catch ex As Exception
                                        oDataSet = Nothing
                                    End Try
                                End If
                                oDataRow = Nothing
                                If oDataSet IsNot Nothing Then
                                    Try
                                        oDataRow = oDataSet.Tables(0).Rows(0)
                                    Catch
                                        oDataRow = Nothing
                                    End Try
                                End If
                            End If
                        End If
                    Loop
                    If oDataRow IsNot Nothing Then
                        Try
                            sError = oDataRow("ErrorCode").ToString
                        Catch
                            sError = "9999"
                        End Try
                    End If


                    If oDataSet IsNot Nothing Then
                        Try
                            oDataSet.Dispose()
                        Catch
                        End Try
                        oDataSet = Nothing
                    End If
                    ' A non-zero final ErrorCode is checked before the missing-row case.
                    ' Dispatcher.Invoke shows the message box on the dispatcher thread and blocks
                    ' until it is dismissed. With no dispatcher, the failure shows only as the
                    ' empty return.
                    If sError <> "0" Then

                        sRecoveryFile = String.Empty
                        If AddinModule.oDispatcher IsNot Nothing Then
                            AddinModule.oDispatcher.Invoke(Sub()
                                                               MsgBox("The system was unable to save this item to Evlavel at this time. Please try again", MsgBoxStyle.Exclamation, "Unable to save to Evlavel")
                                                           End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                        End If


                        Return ""
                    End If
                    ' Reached when every attempt returned no row. sError is still its initial "0"
                    ' in that case, so only this check catches the failure.
                    If oDataRow Is Nothing Then
                        sRecoveryFile = String.Empty
                        If AddinModule.oDispatcher IsNot Nothing Then
                            AddinModule.oDispatcher.Invoke(Sub()
                                                               MsgBox("The system was unable to save this item to Evlavel at this time. Please try again", MsgBoxStyle.Exclamation, "Unable to save to Evlavel")
                                                           End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                        End If
                        Return ""
                    End If
                    ' DBNull.ToString yields an empty string, so a NULL UNCPath is returned as "".
                    sPath = oDataRow("UNCPath").ToString
                    nTR = 0
                    ' A NULL track reference leaves nTR at 0 and the mail's TrackReference
                    ' unchanged. That skips the hash below, and the mail's existing reference goes
                    ' into the recovery name.
                    If Not IsDBNull(oDataRow("NewTrackReference")) Then
                        nTR = oDataRow("NewTrackReference")
                        oMail.TrackReference = nTR
                    End If
                    If oDataSet IsNot Nothing Then
                        Try
                            oDataSet.Dispose()
                        Catch
                        End Try
                        oDataSet = Nothing
                    End If
                    ' The hash and sent time are stored only for the main mail file and only when
                    ' a new track reference was returned. The sent date is converted to UTC, and
                    ' if reading SentDate throws, MailDate is used instead.
                    If oMail.IsMainMailFile Then
                        If nTR <> 0 Then
                            Dim sHashSet As String
                            Dim dSent As Date
                            Try
                                dSent = oMail.SentDate
                                dSent = GetUTCTime(dSent)
                                sHashSet = GetSQLStatement("SaveDATHash", nTR.ToString, oMail.HashCode, Format(dSent, "yyyyMMdd HH:mm:ss"))
                            Catch
                                dSent = oMail.MailDate
                                dSent = GetUTCTime(dSent)
                                sHashSet = GetSQLStatement("SaveDATHash", nTR.ToString, oMail.HashCode, Format(dSent, "yyyyMMdd HH:mm:ss"))
                            End Try
                            ' A failure here is only logged, since the diary attachment already
                            ' exists.
                            Try
                                oKHData.ExecuteStatement(sHashSet, True)
                            Catch ex As Exception
                                Debug.DebugMessage(SeverityEnum.Warning, "Error in SaveEmailAttachments :" & ex.Message)
                            End Try
                        End If

                    End If

                    Try
                        If Not String.IsNullOrEmpty(sRecoveryFile) Then
                            ' Example: a folder path, then "\" and the timestamp, track reference
                            ' 57 and an incoming "item.msg" give "<folder>\<timestamp>_57.msg".
                            sRecoveryFile = sRecoveryFile & "_" & oMail.TrackReference.ToString & IO.Path.GetExtension(sInternalRecover)
                        End If
                    Catch
                        sRecoveryFile = String.Empty
                    End Try

                    Return sPath
                Catch ex As Exception
                    sRecoveryFile = String.Empty
                    If oDataSet IsNot Nothing Then
                        Try
                            oDataSet.Dispose()
                        Catch
                        End Try
                    End If
                    If AddinModule.oDispatcher IsNot Nothing Then
                        AddinModule.oDispatcher.Invoke(Sub()
                                                           MsgBox("The system was unable to save this item to Evlavel at this time. Please try again", MsgBoxStyle.Exclamation, "Unable to save to Evlavel")
                                                       End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    End If

                    Return ""
                End Try

            End If
        Catch ex As Exception
            ' Errors outside the inner block, such as one raised while building the statement, are
            ' only logged and show no message.
            Debug.DebugMessage(SeverityEnum.Warning, "Error in SaveEmailAttachments :" & ex.Message)
        Finally
            DBManager.KillKHDataObject(oKHData)
        End Try
        ' Reached for action IDs of zero or less, and after the logged error above.
        sRecoveryFile = String.Empty
        Return ""
    End Function

#End Region
End Class
End Namespace
