' Imports a file-sharing link that arrives as an Outlook attachment and registers it against a
' matter document folder in the database. The single routine saves the attachment to the temp
' folder and decrypts it into an XML settings document. It reads the server type and server
' attributes, then resolves the proxy settings and the server type ID through stored procedures.
' After the user picks a matter and an optional folder in the search dialog, it creates a folder
' when none was chosen, refuses a name already in use, tests the credentials by logging in once,
' and stores the link through a guarded dynamic SQL call. Most failures leave silently; only the
' feature checks, an unknown server type, a name clash and the final outcome show a message.
Option Explicit On
Imports DalvaNia.Objects

Namespace BL

    Partial Friend Class OutlookCode


#Region "File Sharing"
        ''' <summary>
        ''' Requires both the document-folder and file-sharing features to be on. A site with either
        ''' one off gets a warning and nothing else runs.
        ''' </summary>
        Public Shared Sub FileSharingImport(ByVal oAtt As Microsoft.Office.Interop.Outlook.Attachment)

            ' If we are not using Document Folders then the Import File Sharing functionality is not available
            If DBManager.UseDocFolders = False Then
                MsgBox("This functionality is not available for your site. Please contact Evlavel to arrange for enabling Document Folders functionality.", MsgBoxStyle.Exclamation, "Cannot Import File Sharing Link")
                Exit Sub
            End If

            If FileSharingGlobals.FileSharingEnabled = False Then
                MsgBox("This functionality is not available for your site. Please contact Evlavel to arrange for enabling File Sharing functionality.", MsgBoxStyle.Exclamation, "Cannot Import File Sharing Link")
                Exit Sub
            End If

            ' strSQL is reused for both guarded dynamic statements built further down.
            Dim strSQL As String = String.Empty

            ' Every setting starts empty or zero, so an attribute missing from the XML, or a proxy
            ' row that is never found, leaves the default and is passed on as it is.
            Dim strServerType As String = String.Empty
            Dim intServerID As Integer = 0
            Dim strServerName As String = String.Empty
            Dim strDomain As String = String.Empty
            Dim strSiteID As String = String.Empty
            Dim strClientID As String = String.Empty
            Dim strClientSecret As String = String.Empty
            Dim strRootFolder As String = String.Empty
            Dim strCollabFolderName As String = String.Empty
            Dim intCollabFolder As Integer = 0
            Dim strCollabMatter As String = String.Empty
            Dim strClientUserID As String = String.Empty
            Dim strClientPassword As String = String.Empty
            Dim intProxyType As Integer = 0
            Dim strProxyServer As String = String.Empty
            Dim intProxyPort As Integer = 0
            Dim intDeletedServersAvailable As Integer = 0
            Dim strNewServerName As String = String.Empty

            Dim strXMLFileSharingDetails As String = String.Empty
            Dim strDeletedServers As String = String.Empty
            ' strOldFolderName and intOldFolderID describe the local document folder the link
            ' attaches to. They are filled from the search result or by the folder-creation step.
            Dim strOldFolderName As String = String.Empty
            Dim intOldFolderID As Integer = 0
            Dim strMatterID As String = String.Empty
            Dim strServerFolderID As String = String.Empty
            Dim strFolderFolderID As String = String.Empty

            ' Get the Attachment name
            Dim strFileName As String = String.Empty

            ' Any failure reading the attachment name ends the import without a message.
            Try
                strFileName = oAtt.FileName
            Catch
                Exit Sub
            End Try

            ' An empty name skips all of the work below and drops straight to the failure message
            ' at the end.
            If Not String.IsNullOrEmpty(strFileName) Then
                strFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, strFileName)

                ' A leftover file with the same name is removed first so SaveAsFile writes fresh
                ' content. A failed delete is ignored, and the save is left to fail on its own.
                Try
                    If GarlaZo.NetworkSecurity.FileExists(strFileName) Then
                        GarlaZo.NetworkSecurity.DeleteFileHard(strFileName)
                    End If
                Catch
                End Try

                Try
                    oAtt.SaveAsFile(strFileName)
                Catch
                    Exit Sub
                End Try

                ' Confirms the save really produced a file before reading it.
                Try
                    If GarlaZo.NetworkSecurity.FileExists(strFileName) = False Then
                        Exit Sub
                    End If
                Catch
                    Exit Sub
                End Try

                ' The attachment should be an encrypted XML Document
                Try
                    ' The whole file text is decrypted in one piece. A read or decrypt failure
                    ' leaves the string empty, which stops the import a few lines below.
                    strXMLFileSharingDetails = Encryption.Decrypt(GarlaZo.NetworkSecurity.FileReadAllText(strFileName))
                Catch
                End Try

                ' The temp copy is deleted right after reading, whether or not decryption worked,
                ' so the saved attachment does not outlive the read.
                Try
                    GarlaZo.NetworkSecurity.DeleteFileHard(strFileName)
                Catch
                End Try

                If String.IsNullOrEmpty(strXMLFileSharingDetails) Then Exit Sub

                ' Load the XMLDocument
                Dim XMLDoc As New Xml.XmlDocument
                ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by
                ' the document.
                XMLDoc.XmlResolver = Nothing
                XMLDoc.LoadXml(strXMLFileSharingDetails)

                ' Look for the main node.  Should be EvlavelFileSharingSettings
                Dim xmlEvlaVelFileSharing As Xml.XmlElement = CType(XMLDoc.SelectSingleNode("EvlavelFileSharingSettings"), Xml.XmlElement)
                ' Without the expected root element, or without a ServerType child under it, the
                ' import stops silently.
                If xmlEvlaVelFileSharing Is Nothing Then Exit Sub

                Dim xmlServerType As Xml.XmlElement = CType(xmlEvlaVelFileSharing.SelectSingleNode("ServerType"), Xml.XmlElement)
                If xmlServerType Is Nothing Then Exit Sub

                ' ServerType is matched later, by exact text, against the TypeName column of the
                ' server-type list.
                strServerType = xmlServerType.InnerText

                strDeletedServers = String.Empty

                Dim xmlAttrib As Xml.XmlAttribute

                ' The Server element is optional, and each attribute on it is read on its own, so
                ' any missing one keeps its empty default. The clientid, clientsecret,
                ' clientuserid and clientpassword values are individually encrypted inside the
                ' already-decrypted document and are decrypted again here; the other attributes
                ' are plain text.
                Dim xmlServerSettings As Xml.XmlElement = CType(xmlEvlaVelFileSharing.SelectSingleNode("Server"), Xml.XmlElement)
                If Not xmlServerSettings Is Nothing Then
                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("name"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strServerName = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("domain"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strDomain = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("siteid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strSiteID = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("clientid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strClientID = Encryption.Decrypt(xmlAttrib.Value)
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("clientsecret"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strClientSecret = Encryption.Decrypt(xmlAttrib.Value)
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("rootfolder"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strRootFolder = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("collabmatter"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strCollabMatter = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("collabfolder"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strCollabFolderName = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("clientuserid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strClientUserID = Encryption.Decrypt(xmlAttrib.Value)
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("clientpassword"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strClientPassword = Encryption.Decrypt(xmlAttrib.Value)
                    End If

                    ' The three folder IDs are kept as opaque strings and passed unchanged into
                    ' the link procedure.
                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("serverfolderid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strServerFolderID = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("matterfolderid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strMatterID = xmlAttrib.Value
                    End If

                    xmlAttrib = CType(xmlServerSettings.Attributes.GetNamedItem("folderfolderid"), Xml.XmlAttribute)
                    If Not xmlAttrib Is Nothing Then
                        strFolderFolderID = xmlAttrib.Value
                    End If
                End If

                Dim khData As GalvoNix.KHData
                Dim msShell As KHWPFMatSearch.MatSearch

                Dim xmlResult As Xml.XmlDocument = Nothing
                Dim clsMatter As KHWPFMatSearch.MatterListEntry = Nothing

                ' Check if we are using an up to date Azure Authentication version
                AddinModule.CheckAzureAuthentication()

                ' One data object serves every database call below, so the application name and
                ' handler code are set before the first query.
                khData = New GalvoNix.KHData
                khData.ApplicationName("KHFramework")
                khData.CurrentHandlerCode = IOManager.GetHandlerCode
                ' The matter search component reads the handler code from its own shared field, so
                ' it is set here before the dialog opens.
                KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = IOManager.GetHandlerCode()

                ' We need to get the Proxy settings as well.
                Dim objDS As DataSet = Nothing
                ' Proxy settings come only from rows whose CollabDocFolderID is 0. If several such
                ' rows exist the last one wins, and if none exists intProxyType stays 0, which
                ' maps to the system proxy later. The server and port are read only when the type
                ' is 2.
                objDS = khData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetFileSharingRootFolder]")
                If objDS Is Nothing Then Exit Sub

                If objDS.Tables IsNot Nothing AndAlso objDS.Tables.Count > 0 AndAlso objDS.Tables(0).Rows IsNot Nothing AndAlso objDS.Tables(0).Rows.Count > 0 Then
                    For Each objRow As DataRow In objDS.Tables(0).Rows
                        If objRow.Item("CollabDocFolderID") = 0 Then
                            intProxyType = CInt(objRow.Item("ProxyType"))
                            If intProxyType = 2 Then
                                strProxyServer = CStr(objRow.Item("ProxyServer"))
                                intProxyPort = CInt(objRow.Item("ProxyPort"))
                            End If
                        End If
                    Next
                End If

                ' Each DataSet is disposed and cleared before objDS is reused for the next query.
                If objDS IsNot Nothing Then
                    Try
                        objDS.Dispose()
                    Catch
                    End Try
                End If
                objDS = Nothing

                ' Looks up the numeric ID for the sender's server type. With duplicate TypeName
                ' rows the last match wins, and no match leaves 0.
                objDS = khData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPFileSharingListServerTypes]")

                If objDS Is Nothing Then Exit Sub

                If objDS.Tables IsNot Nothing AndAlso objDS.Tables.Count > 0 AndAlso objDS.Tables(0).Rows IsNot Nothing AndAlso objDS.Tables(0).Rows.Count > 0 Then
                    For Each objRow As DataRow In objDS.Tables(0).Rows
                        If objRow.Item("TypeName") = strServerType Then
                            intServerID = CInt(objRow.Item("id"))
                        End If
                    Next
                End If

                If objDS IsNot Nothing Then
                    Try
                        objDS.Dispose()
                    Catch
                    End Try
                End If
                objDS = Nothing

                ' An ID of 0 means this installation does not list the sender's server type, so
                ' the link cannot be created.
                If intServerID = 0 Then
                    MsgBox("The sender is using a File Sharing Server Solution that is not known to your current implementation. You will need to update the application before you can link to this File Sharing solution.", MsgBoxStyle.Exclamation, "Cannot proceed")
                    Exit Sub
                End If

                msShell = New KHWPFMatSearch.MatSearch

                Dim SSWriteBack As New List(Of KHWPFMatSearch.MatterSearchChoice)
                Dim SS As KHWPFMatSearch.MatterSearchChoice

                ' The dialog gets a single write-back choice: an Ok button marked as the default.
                SS = New KHWPFMatSearch.MatterSearchChoice
                SS.ButtonOption = "Ok"
                SS.DefaultOption = True
                SSWriteBack.Add(SS)

                Dim lSearchhWND As System.IntPtr = System.IntPtr.Zero
                ' Need to get the Outlook Window Handler in order to bring the window up in the foreground
                Try
                    ' The active Outlook window handle becomes the dialog's owner so the search
                    ' appears in front. If no window can be read, the handle stays zero.
                    lSearchhWND = OLEWindow.GetHwnd(objOutlookApp.ActiveWindow)
                Catch
                End Try

                Dim bCancel As Boolean = False

                ' Reprocessing is paused only while the modal search dialog is open and is resumed
                ' as soon as it returns.
                EventHandler.PauseReprocessing = True
                ' bCancel, clsMatter and xmlResult are filled by the dialog, and the rest of the
                ' routine depends on all three.
                msShell.AdvancedMatterSearchForFramework(Nothing, lSearchhWND, IOManager.GetHandlerCode, String.Empty, "Please select the Matter and Document Folder to link to", bCancel, SSWriteBack, clsMatter, False, False, True, True, DBManager.DocFolderDefaultRootName, xmlResult)
                EventHandler.PauseReprocessing = False

                msShell = Nothing

                ' A cancelled search, or one that returns no matter or no result XML, ends the
                ' import without a message.
                If bCancel = True Then Exit Sub

                If clsMatter Is Nothing OrElse xmlResult Is Nothing Then Exit Sub

                Dim xmlSelectedFolder As Xml.XmlElement = Nothing
                Dim Attrib As Xml.XmlAttribute
                Dim ResultException As Exception
                Try
                    ' When the user picked a folder, the local name becomes "matter - folder" and
                    ' its id must parse to a non-zero integer. For example, matter 12345 with
                    ' folder Contracts and id 87 gives "12345 - Contracts" and 87. When no folder
                    ' was picked, the name is just the matter and the id stays 0, which triggers
                    ' folder creation below.
                    xmlSelectedFolder = CType(xmlResult.SelectSingleNode("selectedfolders/folder"), Xml.XmlElement)
                    If Not xmlSelectedFolder Is Nothing Then

                        Attrib = CType(xmlSelectedFolder.Attributes.GetNamedItem("name"), Xml.XmlAttribute)
                        strOldFolderName = String.Concat(clsMatter.Matter, " - ", Attrib.Value)

                        ' Get the ID
                        Attrib = CType(xmlSelectedFolder.Attributes.GetNamedItem("id"), Xml.XmlAttribute)
                        If Integer.TryParse(Attrib.Value, intOldFolderID) = False Then
                            Exit Sub
                        End If
                        If String.IsNullOrEmpty(strOldFolderName) Then Exit Sub
                        If intOldFolderID = 0 Then Exit Sub
                    Else
                        strOldFolderName = clsMatter.Matter
                    End If
                Catch ex As Exception
                    ResultException = ex
                End Try

                ' With no existing folder, a new one is created under the name gathered above,
                ' with the sender's collaboration folder name as the second argument.
                If intOldFolderID = 0 Then
                    Dim strCreateFolder As New Text.StringBuilder(String.Empty)

                    strCreateFolder.Append("[dbo].[ky_NETSPAddFileSharingLinkFolder]")
                    strCreateFolder.Append(" '")
                    ' Quotes are doubled here for the literal inside the procedure call, and the
                    ' whole call is doubled again when placed in @COMMAND. For example, A'B
                    ' becomes A''B in the call and A''''B in the outer statement. SQL Server reads
                    ' that back as the call text, and then as A'B when the call executes.
                    strCreateFolder.Append(strOldFolderName.Replace("'", "''"))
                    strCreateFolder.Append("'")

                    ' The local name gains the collaboration folder suffix only after the first
                    ' procedure argument is built. The procedure therefore sees the plain name,
                    ' while everything after this uses the longer one; for example, "12345"
                    ' becomes "12345 - Shared".
                    strOldFolderName = String.Concat(strOldFolderName, " - ", strCollabFolderName)
                    strCreateFolder.Append(", '")
                    strCreateFolder.Append(strCollabFolderName.Replace("'", "''"))
                    strCreateFolder.Append("'")

                    ' The IF EXISTS guard checks sys.objects for a stored procedure of that name.
                    ' When the procedure is absent nothing runs, no rows come back, and
                    ' intOldFolderID stays 0.
                    strSQL = String.Concat("IF EXISTS(SELECT TOP 1 1 FROM SYS.[objects] [SO] WHERE [SO].[name] = 'ky_NETSPAddFileSharingLinkFolder' AND [SO].[TYPE] = 'P')",
                                           vbNewLine,
                                           "  BEGIN",
                                           vbNewLine,
                                           "    DECLARE @COMMAND VARCHAR(MAX)",
                                           vbNewLine,
                                           "    SET @COMMAND = ",
                                           "'",
                                           strCreateFolder.ToString.Replace("'", "''"),
                                           "'",
                                           vbNewLine,
                                           "    EXEC (@COMMAND)",
                                           vbNewLine,
                                           "  END"
                                           )

                    ' Runs inside a transaction. The new folder ID is read from NewDocFolderID,
                    ' and the last row wins if several are returned.
                    objDS = khData.FillDataSetFromStatementWithTransaction(strSQL)

                    If objDS Is Nothing Then Exit Sub

                    If objDS.Tables IsNot Nothing AndAlso objDS.Tables.Count > 0 AndAlso objDS.Tables(0).Rows IsNot Nothing AndAlso objDS.Tables(0).Rows.Count > 0 Then
                        For Each objRow As DataRow In objDS.Tables(0).Rows
                            intOldFolderID = CInt(objRow.Item("NewDocFolderID"))
                        Next
                    End If

                    If objDS IsNot Nothing Then
                        Try
                            objDS.Dispose()
                        Catch
                        End Try
                    End If
                    objDS = Nothing

                End If

                ' Names longer than 50 characters are cut to the first 50 and trimmed, so a cut
                ' that ends on a space leaves a name shorter than 50. The same value is used for
                ' the existence check, the share and the link.
                If strOldFolderName.Length > 50 Then strOldFolderName = strOldFolderName.Substring(0, 50).Trim

                Dim objFileShare As KHFileShare.FileShare = Nothing
                Dim arrParams As System.Data.OleDb.OleDbParameter()
                Dim param1 As New System.Data.OleDb.OleDbParameter
                Dim blExists As Boolean = False

                ' The existence procedure takes the folder name as its single positional
                ' parameter, so the parameter is left unnamed.
                param1.ParameterName = String.Empty
                param1.Value = strOldFolderName

                arrParams = {param1}

                Try
                    ' A failure in this check is swallowed and treated as "does not exist", so the
                    ' import carries on.
                    blExists = CBool(khData.ExecuteScalar("[dbo].[ky_NETSPFileSharingServerExists]", arrParams, True))
                Catch
                End Try

                ' A clash stops the import here, before any connection to the file share is made.
                If blExists = True Then
                    MsgBox("Cannot import the Folder Link from here." & vbNewLine & vbNewLine & "Possible reasons:" & vbNewLine & "* The folder is already linked to another Document Folder" & vbNewLine & "* The Server Name is already in use" & vbNewLine & "* The Folder Name is already in use" & vbNewLine & vbNewLine & "You may still be able to import the link manually by saving the attachment and importing it through the main application.", MsgBoxStyle.Exclamation, "Cannot proceed")
                    Exit Sub
                End If

                Try
                    ' The handler is attached to the shared GetAuthorisationKey event only for the
                    ' call that builds the share. It is removed on both the success and failure
                    ' paths, so repeated imports do not stack handlers.
                    AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                    objFileShare = KHFileShare.FileShareHandler.GetDisconnectedFileShare(strServerName, strDomain, strOldFolderName, strServerType, intServerID, strSiteID, strClientID, strClientSecret)
                    RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                Catch
                    RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                    Exit Sub
                End Try

                ' The share object is then filled with the decoded connection values, including
                ' the username and password, which GetDisconnectedFileShare does not receive.
                If objFileShare Is Nothing OrElse objFileShare.FileShareConnection Is Nothing Then Exit Sub

                objFileShare.FileShareConnection.Hostname = strServerName
                objFileShare.FileShareConnection.Domain = strDomain
                objFileShare.FileShareConnection.Username = strClientUserID
                objFileShare.FileShareConnection.Password = strClientPassword
                objFileShare.FileShareConnection.SiteID = strSiteID
                objFileShare.FileShareConnection.ClientID = strClientID
                objFileShare.FileShareConnection.ClientSecret = strClientSecret

                ' Proxy type 0 maps to the system proxy, 2 maps to an explicit internet proxy with
                ' the stored server and port, and any other value maps to no proxy. A failure
                ' setting the port falls back to 0.
                Select Case True
                    Case intProxyType = 0
                        objFileShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.System
                        objFileShare.FileShareConnection.ProxyServer = String.Empty
                        objFileShare.FileShareConnection.ProxyPort = 0
                    Case intProxyType = 2
                        objFileShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.Internet
                        objFileShare.FileShareConnection.ProxyServer = strProxyServer
                        Try
                            objFileShare.FileShareConnection.ProxyPort = intProxyPort
                        Catch
                            objFileShare.FileShareConnection.ProxyPort = 0
                        End Try
                    Case Else
                        objFileShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.None
                        objFileShare.FileShareConnection.ProxyServer = String.Empty
                        objFileShare.FileShareConnection.ProxyPort = 0
                End Select

                ' The connection's own authorisation handler is attached for the login test and
                ' detached again on both outcomes.
                AddHandler objFileShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey

                ' Logging out first means Login opens a fresh session with the imported settings.
                ' A failed login ends the import without a message.
                objFileShare.FileShareConnection.Logout()

                If objFileShare.FileShareConnection.Login = False Then
                    RemoveHandler objFileShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                    objFileShare.Kill()
                    Exit Sub
                End If

                ' After a successful test the share is released; it serves only to check that the
                ' credentials work and is not kept.
                RemoveHandler objFileShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                objFileShare.Kill()

                ' The link procedure takes its arguments by position, so this order must match its
                ' parameter list exactly. The four credential values are encrypted again before
                ' storage, and numeric values are written without quotes.
                Dim strDeleteServer As New Text.StringBuilder(String.Empty)

                strDeleteServer.Append("[dbo].[ky_NETSPFileSharingLinkToServer]")
                strDeleteServer.Append(" ")
                strDeleteServer.Append(intServerID.ToString)
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strOldFolderName.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strServerName.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(Encryption.Encrypt(strClientUserID).Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(Encryption.Encrypt(strClientPassword).Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strServerFolderID.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strMatterID.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strFolderFolderID.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(Encryption.Encrypt(strClientID).Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(Encryption.Encrypt(strClientSecret).Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strSiteID.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", ")
                strDeleteServer.Append(intOldFolderID.ToString)
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strCollabMatter.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strCollabFolderName.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strDomain.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", ")
                strDeleteServer.Append(intProxyType.ToString)
                strDeleteServer.Append(", '")
                strDeleteServer.Append(strProxyServer.Replace("'", "''"))
                strDeleteServer.Append("'")
                strDeleteServer.Append(", ")
                strDeleteServer.Append(intProxyPort.ToString)

                ' The same guarded, double-quoted pattern used for folder creation runs the link
                ' procedure. A missing procedure therefore produces no rows and counts as a failed
                ' link.
                strSQL = String.Concat("IF EXISTS(SELECT TOP 1 1 FROM SYS.[objects] [SO] WHERE [SO].[name] = 'ky_NETSPFileSharingLinkToServer' AND [SO].[TYPE] = 'P')",
                                       vbNewLine,
                                       "  BEGIN",
                                       vbNewLine,
                                       "    DECLARE @COMMAND VARCHAR(MAX)",
                                       vbNewLine,
                                       "    SET @COMMAND = ",
                                       "'",
                                       strDeleteServer.ToString.Replace("'", "''"),
                                       "'",
                                       vbNewLine,
                                       "    EXEC (@COMMAND)",
                                       vbNewLine,
                                       "  END"
                                       )

                Dim intReturn As Integer = 0
                ' A NewServerID greater than zero in the last returned row marks success.
                objDS = khData.FillDataSetFromStatementWithTransaction(strSQL)

                If objDS Is Nothing Then Exit Sub

                If objDS.Tables IsNot Nothing AndAlso objDS.Tables.Count > 0 AndAlso objDS.Tables(0).Rows IsNot Nothing AndAlso objDS.Tables(0).Rows.Count > 0 Then
                    For Each objRow As DataRow In objDS.Tables(0).Rows
                        intReturn = CInt(objRow.Item("NewServerID"))
                    Next
                End If

                If objDS IsNot Nothing Then
                    Try
                        objDS.Dispose()
                    Catch
                    End Try
                End If
                objDS = Nothing

                ' Only a positive server ID shows the success message. A zero result falls through
                ' to the failure message below.
                If intReturn > 0 Then
                    MsgBox("The Folder has successfully been linked", MsgBoxStyle.Information, "Success")
                    Exit Sub
                End If
            End If

            ' The early exits above leave without this message. It is shown only when the
            ' attachment name was empty or the link procedure returned no new server ID.
            MsgBox("The Folder was not successfully linked. If you cannot link the folder from here you can try to link it by saving the Attachment and importing it through the main application.", MsgBoxStyle.Exclamation, "Cannot proceed")
        End Sub
#End Region

    End Class

End Namespace
