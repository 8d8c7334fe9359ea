Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports GalvoNix
Imports LorroRix
Imports KHAzureAuthentication
Imports KHCommonControls
Imports ComponentLogon

Namespace BL
    Friend Partial Class OutlookCode

#Region "NOVEMBER 2015 CHANGES"

        ' This is a new procedure, December 2015.
        Public Shared Function ListExistingCasesGeneric(ByVal olItem As Object, ByVal bSentItem As Boolean, ByRef sHash As String, ByRef dateSent As Date) As List(Of AssignedMatter)

            ' Here we want to check whether a case already exists for the item selected.
            ' Reference data will be stored in the variables :
            '   sCaseRef  : the case reference held in the user properties against the case/item
            '   sSubject  : the case subject as a string
            Dim ds As DataSet = Nothing
            Dim cnt As KHData = DBManager.GetGalvoNixObject
            sHash = ""
            dateSent = Nothing
            Dim item As Outlook.ReportItem = Nothing
            Dim sBodyAscii As String = String.Empty

            item = TryCast(olItem, Outlook.ReportItem)

            Try
                Dim oleResult As Object = Nothing

                ' New call to get only the first part of the body up to 1000 characters, converted to simple Ascii
                Try
                    sBodyAscii = ConvertToAsciiSimple(olItem.Body)
                Catch ex As Exception

                End Try

                Try
                    ' Obtain the subject, which should form the first part of the hash
                    sHash = sHash + CheckString(olItem.Subject)
                Catch ex As Exception

                End Try

                Try
                    ' Get the rest of the hash from the body,
                    sHash = sHash + CheckString(olItem.Body)

                    ' Is this required?
                    If Not (item Is Nothing) Then
                        Try
                            item.Save()
                        Catch ex As Exception
                            ' WHAT? We have to make this work on emails that need to be saved to MSG
                        End Try
                    End If

                Catch ex As Exception

                End Try

                sHash = GetHashKey(sHash)

                ' Now .. are we going to process in GetPrevious mode?
                Dim getExisting As Boolean = False
                If getExisting Then
                    Dim l_objData As New List(Of AssignedMatter)()
                    Return l_objData
                End If

                Dim userProps As Outlook.UserProperties = Nothing
                Dim sCaseRef As String = ""
                Dim mailitem As Outlook.MailItem = Nothing

                Dim storeId As String = ""

                ' Try to get the store id
                Dim sEntryId As String = ""

                Try
                    sEntryId = olItem.EntryID.ToString()
                Catch ex As Exception

                End Try

                Try
                    storeId = olItem.Parent.StoreID
                Catch Ex As Exception

                End Try

                If sEntryId <> "" Then
                    Try

                        If (storeId = "") Then

                            oleResult = RedemptionCode.g_rdSession.GetMessageFromID(olItem.EntryID)
                        Else
                            oleResult = RedemptionCode.g_rdSession.GetMessageFromID(olItem.EntryID, storeId)
                        End If
                    Catch Ex As Exception

                    End Try

                End If

                If oleResult Is Nothing Then
                    Try
                        mailitem = TryCast(olItem, Outlook.MailItem)
                        If Not (mailitem Is Nothing) Then
                            dateSent = mailitem.SentOn
                            dateSent = GetUTCTime(dateSent)
                        End If
                    Catch Ex As Exception

                    End Try

                Else
                    dateSent = oleResult.SentOn
                    dateSent = GetUTCTime(dateSent)
                End If

                Try
                    oleResult = Nothing
                Catch ex As Exception

                End Try

                Dim sSubject As String = ""

                Try
                    sSubject = CheckString(olItem.Subject)
                Catch Ex As Exception

                End Try

                Try
                    sBodyAscii = ConvertToAsciiSimple(olItem.Body)
                Catch ex As Exception

                End Try

                Dim existingcases As New List(Of AssignedMatter)()

                If dateSent.Year > 3000 Then
                    Return existingcases
                End If

                Dim ssMessage As String

                ' If it's a response item, then check for an attached or inline case.
                If (Not bSentItem) Then
                    ' This is the overall inline case code
                    Try
                        Try
                            ' **************************************************************
                            ' Case reference in O365 changed by Outlook API latest update
                            ' User property's proxy object's COM wrongly named
                            ' Ugh!
                            ' **************************************************************
                            userProps = olItem.UserProperties
                            sCaseRef = GetOProp(userProps, "CaseReference")

                        Catch Ex As Exception

                        End Try
                    Finally
                        If Not (userProps Is Nothing) Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(userProps)
                            Catch Ex As Exception

                            End Try
                            userProps = Nothing
                        End If
                    End Try
                Else
                    sCaseRef = ""
                End If

                If (Not (mailitem Is Nothing)) Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(mailitem)
                    Catch Ex As Exception

                    End Try
                    mailitem = Nothing
                End If
                Try

                    olItem = Nothing
                Catch ex As Exception

                End Try

                ssMessage = GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sHash, sCaseRef, "", "0", sBodyAscii})

                ' Run procedure to check for matter and retrieve details
                Try

                    ds = cnt.FillDataSetFromStatementWithoutTransaction(ssMessage, True)
                Catch ex As Exception

                End Try

                If ds Is Nothing Then
                    'no existing matter
                    ssMessage = GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sHash, sCaseRef, "", "0"})
                    Try
                        ds = cnt.FillDataSetFromStatementWithoutTransaction(ssMessage, True)
                    Catch ex As Exception

                    End Try
                End If

                Dim matter As AssignedMatter
                If (Not ds Is Nothing) Then
                    Dim HasHashColumn As Boolean = False
                    If ds.Tables(0).Columns.Contains("Hash") Then
                        HasHashColumn = True
                    End If

                    For Each dRow As DataRow In ds.Tables(0).Rows
                        matter = New AssignedMatter()
                        matter.ClientCode = dRow.Item("ClientCode").ToString()
                        matter.ClientName = dRow.Item("ClientName").ToString()
                        matter.MatterCode = dRow.Item("MatterCode").ToString()
                        matter.MatterDescription = dRow.Item("MatterDescription").ToString()
                        matter.ActionID = dRow.Item("ACTIONID")
                        matter.TrackReference = dRow.Item("TrackReference")
                        matter.Subject = dRow.Item("SUBJECT")
                        If HasHashColumn Then
                            ' We have to protect against changes to the sp, so
                            ' if the column is not there, we want to add it but set it to blank.
                            matter.Hash = dRow.Item("Hash")
                        Else
                            matter.Hash = String.Empty
                        End If

                        If HasHashColumn AndAlso Not String.IsNullOrEmpty(sHash) AndAlso sHash = matter.Hash Then
                            existingcases.Add(matter)
                        ElseIf ClearIllegalChars(Trim(CheckString(matter.Subject))) = ClearIllegalChars(Trim(CheckString(sSubject))) Then
                            existingcases.Add(matter)
                        ElseIf ClearIllegalChars(CheckString(matter.Subject)) = "(no subject)" And ClearIllegalChars(sSubject) = "" Then
                            existingcases.Add(matter)
                        ElseIf sCaseRef = String.Empty Then
                            existingcases.Add(matter)
                        End If
                    Next
                Else
                    Try
                        ds.Dispose()
                    Catch ex As Exception

                    End Try
                    ' Refect the latest error. If the result is no records found, bthere will
                    ' be an empty dataset, but with count zero and tables count 1.
                    ' If no records after SQL runs but without error,
                    '   .errorcode = 0
                    ' If the connection succeeds but the SPROC fails, 
                    '   . errorcode = 3 Or 4
                    Dim sError As String = cnt.KHErrorCode.ToString() + " - " + cnt.KHError

                    If cnt.KHErrorCode = 6 Then
                        ' The error is from the network messages list, if Azure we push the user to get a fresh connection
                        If AzureAuthentication.IsAzure Then
                            sError = sError + vbCrLf + vbCrLf + "Please check your Internet connection." + vbCrLf + vbCrLf + "If this error persists, please restart Outlook" + vbCrLf + "and try again."
                        End If

                        AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                    End If
                    Debug.DebugMessage(2, "Error in CheckExistingCases : " & sError)

                End If
                Try
                    ds.Dispose()
                Catch ex As Exception

                End Try
                Return existingcases

            Catch ex As Exception
                Try
                    ds.Dispose()
                Catch disposeEx As Exception

                End Try
                Debug.DebugMessage(2, "Error in CheckExistingCases : " & ex.Message)
                Return New List(Of AssignedMatter)()
            Finally
                If (Not (ds Is Nothing)) Then
                    Try
                        ds.Dispose()
                    Catch Ex As Exception

                    End Try
                    ds = Nothing
                End If
                DBManager.KillKHDataObject(cnt)
            End Try

        End Function

#End Region

        Public Shared Function ListDocumentClassesForMatter(ByVal sMatter As String, ByVal myoconn As KHData) As List(Of DocumentClass)
            ' Dynamicly list document classes for a specific matter.

            Dim ds As DataSet = Nothing

            Dim pHandler As New OleDbParameter("Handler", OleDbType.VarChar, 10)
            Dim pMatter As New OleDbParameter("Matter", OleDbType.VarChar, 20)
            Dim pCurrentDepartmentOnly As New OleDbParameter("CurrentDepartmentOnly", OleDbType.Boolean)
            Dim pIncludeRetired As New OleDbParameter("IncludeRetired", OleDbType.Boolean)

            pHandler.Value = LogonHandler.sHandler
            pMatter.Value = String.Empty

            ' First establish whether to send the matter or blank.
            ' This should be based on an override in Evlavel.ini. Here are the settings :
            ' [Document Classes]
            ' DeptBasedClasses=false|true
            ' We should check for, but not automatically add this setting.
            ' Possible settings
            '   Not exists OR (exists AND value = "false")
            '       Pass empty string. This signals to list all document classes.
            '   exists AND value = "true"
            '       Pass the current matter no.
            If (SharedProc.GetConfigurationSetting("DeptBasedClasses", "False") = "True") Then
                If Not String.IsNullOrEmpty(sMatter) Then
                    pMatter.Value = sMatter
                End If
            End If

            ' If there is a current matter then we must filter by department.
            If Not String.IsNullOrEmpty(pMatter.Value) Then
                pCurrentDepartmentOnly.Value = True
            Else
                pCurrentDepartmentOnly.Value = False
            End If

            pIncludeRetired.Value = False

            Dim oleParameters As OleDbParameter()
            ' Here we have two options for running the query, based on the mssql version 1st Sep 2022 dept
            ' settings available to match the case.
            If DBManager.HasDocClassesForMatter3 Then
                oleParameters = New OleDbParameter() {pHandler, pMatter, pCurrentDepartmentOnly, pIncludeRetired}
            Else
                oleParameters = New OleDbParameter() {pMatter, pCurrentDepartmentOnly, pIncludeRetired}
            End If

            Try

                ' *********************************************
                ' Moved to DocumentClasses table if desired
                If DBManager.HasDocClassesForMatter3 Then
                    ds = myoconn.FillDataSetWithoutTransaction("[dbo].[ky_ListDocumentClassesForMatter3]", oleParameters)
                Else
                    ds = myoconn.FillDataSetWithoutTransaction("[dbo].[ky_ListDocumentClassesForMatter2]", oleParameters)
                End If

                If ds Is Nothing Then
                    ds = myoconn.FillDataSetFromStatementWithoutTransaction(GetSQLStatement("ListDocumentClasses", New String() {""}))
                End If

                Dim l_ObjData As New List(Of DocumentClass)()

                For Each obj In ds.Tables(0).Rows

                    Dim tmpDocClass As New DocumentClass()

                    tmpDocClass.Code = obj.item("ClassCode")

                    tmpDocClass.Description = obj.item("ClassDescription")

                    If obj.item("ClassCode") = "GEN" Then
                        l_ObjData.Insert(0, tmpDocClass)
                    Else
                        l_ObjData.Add(tmpDocClass)
                    End If

                Next

                Return l_ObjData

            Catch ex As Exception
                Debug.DebugMessage(2, "Error in ListDocumentClassesForMatter : " & ex.Message)
                Return New List(Of DocumentClass)()

            Finally
                If Not (ds Is Nothing) Then
                    Try
                        ds.Dispose()
                    Catch Ex As Exception

                    End Try
                    ds = Nothing
                End If

            End Try
        End Function

    End Class

End Namespace
