Imports System.Xml
Imports System.Xml.XPath
Imports DalvaNia.Constants
Imports AddinExpress.OL
Imports Microsoft.Win32
Imports Microsoft.Office.Interop

Namespace BL
    Partial Friend Class OutlookCode

#Region "Private Code"

#Region "Utility Methods"

        '   Code added to get a property at type Object from RDO(Outlook) object.
        Public Shared Function GetOProp(ByRef oProps As Outlook.UserProperties, ByVal strPropName As String) As String
            'Get the specified field
            'Returns
            '......."" if the property is not found
            '......a string value (even if the property is numeric, date etc) otherwise

            Dim objThisProp As Outlook.UserProperty = Nothing
            Dim strThisPropVal As String = ""
            Try
                objThisProp = oProps.Find(strPropName)
            Catch
                'An error occured - this is last ditch check so don't worry about any errors
                'If the object really should have been there then any dependent logic should have generated an error

                'Ensure the object is cleared
                If objThisProp IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                    Catch : End Try
                    objThisProp = Nothing
                End If

                Return ""
            Finally
            End Try

            If objThisProp Is Nothing Then Return ""

            'If we get here then we have found the property
            'Now we need to handle the variant return value

            Dim bCouldConvert As Boolean = False

            Try
                strThisPropVal = objThisProp.Value.ToString
                bCouldConvert = True
            Catch ex As Exception
                'If we got here then the we can't simply cast it (may be overly strict)
            End Try

            If bCouldConvert Then
                'We should be Ok to treat value as a string
                Try
                    '2021-05-11 - UDT4973 - Way too much fucking about.  
                    '                       Sometimes Outlook's API has two different ways to guide you 
                    '                       into an arena where the sin bin whistle blows and you go
                    '                       three times around the track before being told what to do.
                    'Not reqd in this sort of sequence (but may well be in a for/each) [indeed it will cause an error
                    If objThisProp IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                        Catch : End Try
                    End If
                    objThisProp = Nothing
                    'Ensure that the string we pass back is not nothing
                Catch : End Try
                If strThisPropVal Is Nothing Then strThisPropVal = ""
                If String.IsNullOrEmpty(strThisPropVal) Then strThisPropVal = ""
                Return strThisPropVal
            Else
                'Evaluation as a String threw an error, so try to get the value as an Array
                Dim astrThisPropVal() As String
                Dim strBuildPropValsList As String = ""

                Try
                    astrThisPropVal = objThisProp.Value
                    'Now build a comma delimited string
                    Dim lngC As Integer

                    For lngC = 0 To UBound(astrThisPropVal)
                        strBuildPropValsList = strBuildPropValsList & astrThisPropVal(lngC) & ","
                    Next lngC

                    'Now lose the last comma
                    If Len(strBuildPropValsList) > 0 Then
                        strBuildPropValsList = Mid(strBuildPropValsList, 1, Len(strBuildPropValsList) - 1)
                    End If

                Catch
                    'Empty the return value
                    strBuildPropValsList = ""
                Finally
                    '2021-05-11 - UDT4973 - Way too much fucking about.  
                    '                       Sometimes Outlook's API has two different ways to guide you 
                    '                       into an arena where the sin bin whistle blows and you go
                    '                       three times around the track before being told what to do.
                    'Not reqd in this sort of sequence (but may well be in a for/each) [indeed it will cause an error]
                    If objThisProp IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                        Catch : End Try
                        objThisProp = Nothing
                    End If
                End Try

                'Ensure the object is cleared
                Try
                    '2021-05-11 - UDT4973 - Way too much fucking about.  
                    '                       Sometimes Outlook's API has two different ways to guide you 
                    '                       into an arena where the sin bin whistle blows and you go
                    '                       three times around the track before being told what to do.
                    'Not reqd in this sort of sequence (but may well be in a for/each) [indeed it will cause an error]
                    If objThisProp IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                        Catch : End Try
                        objThisProp = Nothing
                    End If
                Catch ex As Exception
                End Try

                'Ensure that the string we pass back is not nothing
                If strBuildPropValsList Is Nothing Then strBuildPropValsList = ""
                If String.IsNullOrEmpty(strBuildPropValsList) Then strBuildPropValsList = ""
                Return strBuildPropValsList.ToString
            End If 'We handled the string ByRef with a trapped error case

            'End of code, we should not have got here
        End Function

        Public Shared Function GetRDOProp(ByRef oProps As Object, ByVal strPropName As String) As String
            'Get the specified field
            'Returns
            '......."" if the property is not found
            '......a string value (even if the property is numeric, date etc) otherwise

            Dim objThisProp As Object = Nothing
            Dim strThisPropVal As String = ""
            Try
                objThisProp = oProps.Find(strPropName)
            Catch
                Return String.Empty
            End Try

            If objThisProp Is Nothing Then
                Return String.Empty
            End If

            Try
                If objThisProp.Value Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                    Catch
                    End Try
                    objThisProp = Nothing
                    Return String.Empty
                End If
            Catch
            End Try

            'If we get here then we have found the property
            'Now we need to handle the variant return value

            Dim bCouldConvert As Boolean = False

            Try
                If objThisProp IsNot Nothing Then
                    strThisPropVal = objThisProp.Value.ToString
                    bCouldConvert = True
                End If
            Catch
                'If we got here then the we can't simply cast it (may be overly strict)
            End Try

            If bCouldConvert Then
                'We should be Ok to treat value as a string
                '2021-05-11 - UDT4973 - Way too much fucking about.  
                '                       Sometimes Outlook's API has two different ways to guide you 
                '                       into an arena where the sin bin whistle blows and you go
                '                       three times around the track before being told what to do.
                If objThisProp IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                    Catch : End Try
                End If
                Try
                    objThisProp = Nothing
                    'Ensure that the string we pass back is not nothing
                Catch : End Try
                If strThisPropVal Is Nothing Then strThisPropVal = ""
                If String.IsNullOrEmpty(strThisPropVal) Then strThisPropVal = ""
                Return strThisPropVal
            Else
                'Evaluation as a String threw an error, so try to get the value as an Array
                Dim astrThisPropVal() As String
                Dim strBuildPropValsList As String = ""

                Try
                    astrThisPropVal = objThisProp.Value
                    'Now build a comma delimited string
                    Dim lngC As Integer

                    For lngC = 0 To UBound(astrThisPropVal)
                        strBuildPropValsList = strBuildPropValsList & astrThisPropVal(lngC) & ","
                    Next lngC

                    'Now lose the last comma
                    If Len(strBuildPropValsList) > 0 Then
                        strBuildPropValsList = Mid(strBuildPropValsList, 1, Len(strBuildPropValsList) - 1)
                    End If

                Catch ex As Exception
                    'Empty the return value
                    strBuildPropValsList = ""
                End Try

                'Ensure the object is cleared
                If objThisProp IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objThisProp)
                    Catch
                    End Try
                End If
                Try
                    objThisProp = Nothing
                Catch ex As Exception
                End Try

                'Ensure that the string we pass back is not nothing
                If strBuildPropValsList Is Nothing Then strBuildPropValsList = ""
                If String.IsNullOrEmpty(strBuildPropValsList) Then strBuildPropValsList = ""
                Return strBuildPropValsList.ToString
            End If 'We handled the string ByRef with a trapped error case

            'End of code, we should not have got here
        End Function

        Friend Shared Function CheckEvlavelView() As Boolean
            'Set up the Evlavel View
            Try
                '2023-09-25 - BRN-2449
                Dim objInboxFolder As Outlook.MAPIFolder = Nothing
                Dim objFolderView As Outlook.Views = Nothing
                Dim objKhView As Outlook.View = Nothing
                Try
                    objInboxFolder = OutlookCode.InboxFolder
                    objFolderView = objInboxFolder.Views
                    objKhView = Nothing

                    'Check if a Evlavel view is present
                    For Each tView As Outlook.View In objFolderView
                        Try
                            If tView.Name.Equals("Evlavel View") Then
                                objKhView = tView 'Use the View Found
                                Exit For
                            End If
                        Catch ex As Exception
                            'Error iterating through inbox views
                            Debug.DebugMessage(Debug.OutputType.Error, "Error iterating through inbox views :" & ex.Message)
                        Finally
                            System.GC.Collect()
                        End Try
                    Next

                    'RENTARA View Check
                    If (objKhView Is Nothing) Then
                        Dim sKhViewXml As String = IOManager.GetEvlavelViewXML()

                        'Check view xml is present, if not abort .
                        If String.IsNullOrEmpty(sKhViewXml) Then
                            Return False
                        End If

                        '2023-09-25 -BRN-2445
                        'Create a new Evlavel View
                        objKhView = objFolderView.Add("Evlavel View", Microsoft.Office.Interop.Outlook.OlViewType.olTableView, Microsoft.Office.Interop.Outlook.OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
                        objKhView.XML = sKhViewXml
                        objKhView.Save()
                    End If
                    Debug.DebugMessage(Debug.OutputType.Action, "Evlavel View Added Successfully")
                Catch ex As Exception
                    Debug.DebugMessage(Debug.OutputType.Error, " Error Adding View = " & ex.Message)
                    Return False
                Finally
                    System.GC.Collect()
                End Try
                Return True

            Catch ex As Exception
                Debug.DebugMessage(Debug.OutputType.Error, "Error in CheckEvlavelView() :" & ex.Message)
                Return False
            End Try
        End Function

        ' ===================================================================
        ' Description: Save Accepted email to the Evlavel server
        '              ReturnActionId = True-> ActionId/False-> No Need
        '              PostTime       = True-> on server time Post
        ' ===================================================================
        Public Shared Function SaveEmail(ByVal mailObj As KHEmail, ByVal isAttachment As Boolean, ByVal PostTime As Boolean, ByVal TimeToPost As Integer) As Integer
            Dim data As GalvoNix.KHData = DBManager.GetGalvoNixObject
            Try
                Dim nActionId As Integer
                Dim strSelect As String = ""
                Dim strStatus As String = "NA"

                Dim AcK As String = ""
                Dim AcP As String = ""
                Dim AcH As String = ""
                Dim AcHL As String = ""
                Dim AcTeamS As String = ""
                Dim AcPub As String = ""

                'getting Post Specified details from the ActionCode
                'cant load the AcK from template due to some Actions being combinations
                'correct AcK from the WBAction is in the appointment object

                AcK = mailObj.ActionCode

                'Pt2009.4-Defect# 187-If no action code is selected,by default value 'EMI' should be selected
                If String.IsNullOrEmpty(AcK) Then AcK = "EMI"
                If AcK = "" Then AcK = "EMI"
                'End of changes for Part#2 of Pt2009.4-Defect# 187

                strSelect = Globals.GetSQLStatement("GetEmailAction", New String() {AcK})
                Dim ds As DataSet = Nothing
                Dim tdRow As DataRow = Nothing

                Try
                    If data IsNot Nothing Then ds = data.FillDataSetFromStatementWithoutTransaction(strSelect)
                    tdRow = ds.Tables(0).Rows(0)
                Catch ex As Exception
                    DBManager.KillKHDataObject(data)
                    MsgBox("PT2013.1 - unexpected error creating Diary Step: " & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    SaveEmail = 0
                    Exit Function
                Finally
                    If ds IsNot Nothing Then
                        Try
                            ds.Dispose()
                        Catch : End Try
                        ds = Nothing
                    End If
                End Try

                'Major refining of settings for AcK, AcP, AcH, AcHL, AcPub and AcTeamS
                'Originally code was delighting in returning old, redundant previous
                '   user specified settings from strSelect{} object
                'Is only logical to positively check things exist, and re-position

                AcP = "E"
                If Not String.IsNullOrEmpty(mailObj.AppointmentActionType) Then AcP = mailObj.AppointmentActionType

                '2022-01-25 UDT3933
                ''handle rule based processing. 
                '   The Handle*** properties are for the acting fee earner in a returned pose envelope.
                '   They will always be blank for these envelopes, where a fee earner is accepting an email directly
                '   into the Evlavel Appointments component.
                If Not String.IsNullOrEmpty(mailObj.AppointmentHandler) Then
                    mailObj.Handler = mailObj.AppointmentHandler
                End If

                'Default values:
                AcH = "N"
                AcHL = "N"
                AcTeamS = "0"
                AcPub = "N"
                'Long story shorter, do not trust this in any way
                If Not tdRow Is Nothing Then
                    strStatus = tdRow.Item("STATUS").ToString
                    If Not String.IsNullOrEmpty(mailObj.AppointmentActionType) Then
                        AcP = mailObj.AppointmentActionType
                    Else
                        AcP = tdRow.Item("ACTIONCATEGORY").ToString
                    End If
                    AcH = tdRow.Item("PRIORITY").ToString
                    If String.IsNullOrEmpty(AcH) Then
                        AcH = "N"
                    Else
                        AcH = AcH.Substring(0, 1).ToUpper
                    End If
                    AcHL = tdRow.Item("HIGHLIGHTED").ToString
                    If String.IsNullOrEmpty(AcHL) Then
                        AcHL = "N"
                    Else
                        If Not AcHL = "Y" Then
                            AcHL = "N"
                        End If
                    End If
                    AcTeamS = tdRow.Item("BILLABLE").ToString
                    If String.IsNullOrEmpty(AcTeamS) Then
                        AcTeamS = "0"
                    Else
                        If Not AcTeamS = "Y" Then
                            AcTeamS = "0"
                        Else
                            AcTeamS = "1"
                        End If
                    End If
                    'we already have action code from above.

                    AcPub = tdRow.Item("PUBLISHER").ToString.ToUpper
                    If String.IsNullOrEmpty(AcPub) Then
                        AcPub = "N"
                    Else
                        If Not AcPub = "Y" Then
                            AcPub = "N"
                        End If
                    End If

                End If

                'Pt2009.4 Job 28-Export attachment seperately to account
                If isAttachment Then
                    If String.IsNullOrEmpty(AcP) OrElse AcP = "E" Then
                        AcP = "A"
                    End If
                End If

                'setting the subject if this is blank - need to have a value
                'to create action from template. 

                Dim AcT As String = ""
                Dim AcC As String = ""

                Try
                    AcT = CheckString(mailObj.Subject)

                Catch ex As Exception

                End Try
                If AcT = "" Then
                    AcT = "(no subject)"

                End If

                If isAttachment Then
                    AcC = "N"
                Else
                    AcC = "Y"
                End If

                '' ''Handles Return Envelope Processing - appointment may need to have an envelope 
                '' ''handle at some point for completing the envelope - .RegisterAsCompleted is only set 
                '' ''in GFA service. 
                '' ''if pCompleted = 0, not completed still in process. for these appointments, the FunctionCat (process),
                '' ''SubCat (function) and CatCat (result category) need to be specified 
                'Populate the parameters The order is important
                Dim pStatus As New System.Data.OleDb.OleDbParameter("pStatus", _
                                               System.Data.OleDb.OleDbType.Integer)
                pStatus.Value = CType(mailObj.RegisterAsCompleted, Integer)

                Dim pDate As New System.Data.OleDb.OleDbParameter("pDate", _
                                               System.Data.OleDb.OleDbType.Date)
                pDate.Value = Globals.GetUTCTime(mailObj.MailDate)

                Dim pDueDate As New System.Data.OleDb.OleDbParameter("pDueDate", _
                                               System.Data.OleDb.OleDbType.Date)
                pDueDate.Value = Globals.GetUTCTime(mailObj.MailDate)

                Dim pSentDate As New System.Data.OleDb.OleDbParameter("pSentDate", _
                                               System.Data.OleDb.OleDbType.Date)
                pSentDate.Value = Globals.GetUTCTime(mailObj.MailDate)

                Dim pCaseCode As New System.Data.OleDb.OleDbParameter("pCaseCode", _
                                               System.Data.OleDb.OleDbType.VarChar, 20)
                pCaseCode.Value = mailObj.CaseRef

                Dim pActionCode As New System.Data.OleDb.OleDbParameter("pCaseCode", _
                                               System.Data.OleDb.OleDbType.Char, 15)
                pActionCode.Value = AcK

                Dim pActionType As New System.Data.OleDb.OleDbParameter("pActionType", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pActionType.Value = AcP

                Dim pActionStatus As New System.Data.OleDb.OleDbParameter("pActionStatus", _
                                               System.Data.OleDb.OleDbType.Char, 3)
                pActionStatus.Value = strStatus

                Dim pActionPriority As New System.Data.OleDb.OleDbParameter("pActionPriority", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pActionPriority.Value = AcH

                Dim poPActionHighlighted As New System.Data.OleDb.OleDbParameter("poPActionHighlighted", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                poPActionHighlighted.Value = AcHL

                Dim pActionBillable As New System.Data.OleDb.OleDbParameter("pActionBillable", _
                                               System.Data.OleDb.OleDbType.Integer)
                pActionBillable.Value = CType(AcTeamS, Integer)

                Dim pWorkPRocess As New System.Data.OleDb.OleDbParameter("pWorkPRocess", _
                                               System.Data.OleDb.OleDbType.Integer)
                pWorkPRocess.Value = CType(CheckString(mailObj.WorkProcess), Integer)

                Dim pPublish As New System.Data.OleDb.OleDbParameter("pPublish", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pPublish.Value = AcPub

                Dim pFNCode As New System.Data.OleDb.OleDbParameter("pFNCode", _
                                               System.Data.OleDb.OleDbType.VarChar, 10)
                'Handle rule based processing. 
                '   The Handle*** properties are for the acting fee earner in a returned pose envelope.
                '   They will always be blank for these envelope, where a fee earner is accepting an email directly
                '   into the Evlavel Appointments component.
                '   The Evlavel Appointments component provides the Action Type.
                pFNCode.Value = CheckString(mailObj.Handler)

                Dim pTeamCode As New System.Data.OleDb.OleDbParameter("pTeamCode", _
                                               System.Data.OleDb.OleDbType.VarChar, 10)
                'Handle rule based processing. 
                '   The Handle*** properties are for the acting fee earner in a returned pose envelope.
                '   They will always be blank for these envelope, where a fee earner is accepting an email directly
                '   into the Evlavel Appointments component.
                '   The Evlavel Appointments component provides the Action Type.
                pTeamCode.Value = CheckString(mailObj.HandlerTeam)
                Dim safeStr As String = Globals.ConvertToAsciiSimple(mailObj.Body)
                Dim pText1 As New System.Data.OleDb.OleDbParameter("pText1", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pText1.Value = safeStr

                Dim pAttachment As New System.Data.OleDb.OleDbParameter("pAttachments", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pAttachment.Value = "N"

                safeStr = String.Empty
                safeStr = Globals.ConvertToAsciiSimple(mailObj.FromName)
                Dim pEmailAddress As New System.Data.OleDb.OleDbParameter("pEmailAddress", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pEmailAddress.Value = safeStr

                safeStr = String.Empty
                safeStr = Globals.ConvertToAsciiSimple(mailObj.ToName)
                Dim pAddressTo As New System.Data.OleDb.OleDbParameter("pAddressTo", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pAddressTo.Value = safeStr

                safeStr = String.Empty
                safeStr = Globals.ConvertToAsciiSimple(mailObj.CC)
                Dim pCCTo As New System.Data.OleDb.OleDbParameter("pCCTo", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pCCTo.Value = safeStr

                safeStr = String.Empty
                safeStr = Globals.ConvertToAsciiSimple(mailObj.BCC)
                Dim pBCCTo As New System.Data.OleDb.OleDbParameter("pBCCTo", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pBCCTo.Value = safeStr

                Dim pemail As New System.Data.OleDb.OleDbParameter("pemail", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pemail.Value = AcC

                safeStr = Globals.ConvertToAsciiSimple(AcT)
                Dim pSubject As New System.Data.OleDb.OleDbParameter("pSubject", _
                                               System.Data.OleDb.OleDbType.VarChar, -1)
                pSubject.Value = safeStr

                Dim pProcessType As New System.Data.OleDb.OleDbParameter("pProcessType", _
                                               System.Data.OleDb.OleDbType.Char, 1)
                pProcessType.Value = CheckString(mailObj.Direction)

                Dim pLocation As New System.Data.OleDb.OleDbParameter("pLocation", _
                                               System.Data.OleDb.OleDbType.VarChar, 50)
                pLocation.Value = CheckString(mailObj.Location)

                Dim pDuration As New System.Data.OleDb.OleDbParameter("pDuration", _
                                               System.Data.OleDb.OleDbType.Integer)
                pDuration.Value = mailObj.Duration

                Dim params() As System.Data.OleDb.OleDbParameter = _
                    {pStatus, pDate, pDueDate, pSentDate, pCaseCode, _
                                       pActionCode, pActionType, pActionStatus, _
                                       pActionPriority, poPActionHighlighted, _
                                       pActionBillable, pWorkPRocess, pPublish, pFNCode, pTeamCode, pText1, _
                                       pAttachment, pEmailAddress, pAddressTo, pCCTo, pBCCTo, pemail, pSubject, _
                                       pProcessType, pLocation, pDuration}

                tdRow = Nothing
                ds = Nothing
                Try
                    If data IsNot Nothing Then ds = data.FillDataSetWithoutTransaction("[dbo].[ky_WDCreateDiaryStep5]", params)
                    tdRow = ds.Tables(0).Rows(0)
                Catch ex As Exception
                    DBManager.KillKHDataObject(data)
                    MsgBox("PT2013.1 - unexpected error creating Diary Step: " & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    SaveEmail = 0
                    Exit Function
                Finally
                    If ds IsNot Nothing Then
                        Try
                            ds.Dispose()
                        Catch : End Try
                        ds = Nothing
                    End If
                End Try

                If tdRow Is Nothing Then
                    DBManager.KillKHDataObject(data)
                    MsgBox("PT2013.2 - unexpected error creating Diary Step: Unknown Error")
                    SaveEmail = 0
                    Exit Function
                End If

                If tdRow.Item("ErrorCode").ToString <> "0" Then
                    Dim msg As String = "PT2013.3 - unexpected error creating Diary Step: " & tdRow.Item("ErrorCode").ToString & " - " & tdRow.Item("ErrorMessage").ToString
                    DBManager.KillKHDataObject(data)
                    If msg.IndexOf(": 8") > -1 And msg.IndexOf("already in use") > -1 Then
                        MsgBox("We weren't able to process this email at this time. Please try again.", vbInformation + vbOKOnly, "One moment please")
                    Else
                        MsgBox(msg)
                    End If
                    SaveEmail = 0
                    Exit Function
                End If

                Try
                    nActionId = CInt(tdRow.Item("NewActionID"))
                Catch ex As Exception
                    DBManager.KillKHDataObject(data)
                    MsgBox("PT2013.4 - unexpected error retrieving New Action ID: " & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    SaveEmail = 0
                    Exit Function
                End Try

                'Case Bl-954
                '   No big deal here - recentm matter updates already occured in the Pose processing and this is now
                '   a long way down a totally unrelated code stack!
                If mailObj IsNot Nothing Then
                    If Not String.IsNullOrEmpty(mailObj.Handler) Then
                        If Not String.IsNullOrEmpty(mailObj.CaseRef) Then
                            strSelect = Globals.GetSQLStatement("SetRecentMatter", New String() {mailObj.Handler, mailObj.CaseRef})
                            Try
                                data.ExecuteStatement(strSelect, True)
                            Catch ex As Exception
                                'Ignore error
                            End Try
                        End If
                    End If
                End If

                If nActionId <> 0 Then
                    '-----------------------------------------------------------------------
                    '21-Aug-08: Diary_Task ID generate on Server
                    If PostTime = True Then
                        'Call ky_NETSPCreateEmailTask 
                        Dim spparam1 As New System.Data.OleDb.OleDbParameter("@HANDLER", _
                                        System.Data.OleDb.OleDbType.VarChar, 10)
                        spparam1.Value = mailObj.Handler

                        Dim spparam2 As New System.Data.OleDb.OleDbParameter("@MATTER", _
                                        System.Data.OleDb.OleDbType.VarChar, 20)
                        spparam2.Value = mailObj.CaseRef

                        Dim spparam3 As New System.Data.OleDb.OleDbParameter("@TIME", _
                                        System.Data.OleDb.OleDbType.Integer)
                        spparam3.Value = TimeToPost

                        Dim spparam4 As New System.Data.OleDb.OleDbParameter("@ActionID", _
                                        System.Data.OleDb.OleDbType.Integer)
                        spparam4.Value = nActionId

                        Dim params3() As System.Data.OleDb.OleDbParameter = _
                                    {spparam1, spparam2, spparam3, spparam4}
                        Try
                            data.ExecuteNonQuery("[dbo].[ky_NETSPCreateEmailTask]", params3, True)
                        Catch : End Try

                    End If
                End If
                Return nActionId

            Catch ex As Exception
                Debug.DebugMessage(Debug.OutputType.Error, "Error in SaveEmail() " & ex.Message)
                Return 0
            Finally
                DBManager.KillKHDataObject(data)
                data = Nothing
            End Try
        End Function

        Public Shared Sub MakeEmailAction(ByVal mailObj As KHEmail, ByVal nActionID As Integer)
            Dim sSubject As String = ""
            Try
                sSubject = CheckString(mailObj.Subject)
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sSubject) Then
                sSubject = "(no subject)"
            End If

            Dim data As GalvoNix.KHData = DBManager.GetGalvoNixObject
            Try
            If data IsNot Nothing Then
                Dim SQLUpdate As String = Globals.GetSQLStatement("MakeEmailAction", _
                        New String() {nActionID.ToString, CheckString(mailObj.FromName), _
                        CheckString(mailObj.ToName), sSubject, _
                        Format(Globals.GetUTCTime(mailObj.MailDate), "yyyyMMdd HH:mm:ss"), _
                        Format(Globals.GetUTCTime(mailObj.SentDate), "yyyyMMdd HH:mm:ss"), _
                        Format(Globals.GetUTCTime(mailObj.SentDate), "yyyyMMdd HH:mm:ss")})
                data.ExecuteStatement(SQLUpdate, True)
            End If
            Finally
                DBManager.KillKHDataObject(data)
                data = Nothing
            End Try
        End Sub

#End Region

#End Region

    End Class
End Namespace
