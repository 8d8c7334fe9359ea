' Ties the mail being composed in an Outlook inspector to a case. The case reference comes from a
' short-lived shared hand-off value, the item's user properties or named MAPI properties, or from
' the user. The code then looks up the client name and description in the database and adds a
' default subject line. Buttons let the user pick a case through the matter search, clear it
' (which also strips the case-related properties from the item), pick attachments for the case in
' a WPF dialog run on a dispatcher thread, and replace recipients with case associates. msCaseRef
' and msCaseDescription are the shared state: the pickers and the timer write them, ShowCaseNumber
' and SetClientNameAndDescription refresh them, and the attachment and associate actions refuse to
' run while msCaseRef is empty. Each modal dialog is bracketed by setting
' EventHandler.PauseReprocessing to True and back to False.
Imports KHWPFMatSearch
Imports ComponentLogon
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class frmSendTop
    ''' <summary>
    ''' One-shot timer. StartDTShow creates it with a 200 ms interval and dtShow_Tick disposes it on
    ''' its first tick, so each arming reads the case from the current item once. Because the field
    ''' is WithEvents, setting it to Nothing in KillDTShow also detaches the Tick handler.
    ''' </summary>
    Private WithEvents dtShow As System.Windows.Forms.Timer
    ''' <summary>
    ''' Time of the last write to RFRACaseCode, where DateTime.MinValue means never set. The field
    ''' is Shared, so one write is seen by every instance of the form.
    ''' </summary>
    Private Shared mdRFRACaseCode As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Case code handed over through RFRACaseCode. It is only returned while its time stamp is
    ''' under three seconds old.
    ''' </summary>
    Private Shared msRFRACaseCode As String = String.Empty

    ''' <summary>
    ''' Short-lived hand-off of a case code, which dtShow_Tick reads first. The getter returns the
    ''' value only within three seconds of the last Set and empties it when read later. For example,
    ''' if the code is set at time T, a read at T+2s returns it and a read at T+4s returns an empty
    ''' string and clears msRFRACaseCode. A successful read does not reset the stamp, so every
    ''' reader inside the window gets the same code.
    ''' </summary>
    Public Shared Property RFRACaseCode() As String
        Get
            If mdRFRACaseCode = DateTime.MinValue Then
                msRFRACaseCode = String.Empty
                Return String.Empty
            Else
                ' The three seconds are added to the stored stamp, so the check fails once more
                ' than three seconds have passed since the Set.
                If mdRFRACaseCode.AddSeconds(3.0) < DateTime.Now Then
                    msRFRACaseCode = String.Empty
                    Return String.Empty
                Else
                    Return msRFRACaseCode
                End If
            End If
        End Get
        Set(ByVal value As String)
            ' Each Set restarts the three-second window, even when the same value is written
            ' again.
            mdRFRACaseCode = DateTime.Now
            msRFRACaseCode = value
        End Set
    End Property

    ''' <summary>
    ''' Scratch folder for one run of the attachment dialog. DoSelectAttachments creates it before
    ''' the dialog opens, then empties it and resets the field to an empty string after the dialog
    ''' closes.
    ''' </summary>
    Private msTempFolder As String = ""

    ''' <summary>
    ''' Currently linked case reference. It is written by ShowCaseNumber, btnSelectCase_Click,
    ''' LinkLabel2_LinkClicked and dtShow_Tick. SetClientNameAndDescription can also blank it
    ''' through its ByRef parameter when the case is not found.
    ''' </summary>
    Private msCaseRef As String
    ''' <summary>
    ''' Parsed from the LinkToActionID attribute by SetLinkedActionID. It stays 0 when the attribute
    ''' is absent, the GROUPEMAILTOACTION setting is off, no inspector is attached, or the text is
    ''' not an integer.
    ''' </summary>
    Private mnLinkToActionID As Integer = 0
    ''' <summary>
    ''' SetSubject sets this to "EMI" once a case is present and no code has been set yet.
    ''' </summary>
    Private msActionCode As String
    ''' <summary>
    ''' Display text in the shape "[ref ] client description", built by SetClientNameAndDescription
    ''' or GetMatterNumber. DoSelectAttachments hands it to the attachment dialog as CaseDesc.
    ''' </summary>
    Private msCaseDescription As String = String.Empty
    ''' <summary>
    ''' Flag object that is recreated on every Shown event. DoSelectAttachments shares it through
    ''' EventHandler.moLinksAdded, and MailPropertyChange only warns about recipient changes while
    ''' its LinksAdded is True.
    ''' </summary>
    Private moLinksAdded As frmSendTopLinksAdded
    ''' <summary>
    ''' Recipient addresses joined with ";" as seen at the last checked property change.
    ''' MailPropertyChange compares against it to detect a change in recipients.
    ''' </summary>
    Private msLastRecipients As String = String.Empty
    ''' <summary>
    ''' DoSelectAttachments sets this to the inspector's mail item. Because the field is WithEvents,
    ''' that assignment is what routes the item's PropertyChange event to MailPropertyChange.
    ''' </summary>
    Private WithEvents moMailItem As Outlook.MailItem
    ''' <summary>
    ''' WPF control that the constructor creates and hosts in ElementHost1.
    ''' </summary>
    Private WithEvents moSTC2 As LorroRix.SendTopControl = Nothing

    Public ReadOnly Property LinkToActionID() As Integer
        Get
            Return mnLinkToActionID
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing; an unset reference is reported as an empty string.
    ''' </summary>
    Public ReadOnly Property CaseReference() As String
        Get
            If String.IsNullOrEmpty(msCaseRef) Then
                Return String.Empty
            Else
                Return msCaseRef
            End If
        End Get
    End Property

    ''' <summary>
    ''' Applies data passed in as XML whose root element is NewMailData, reading the optional
    ''' attributes LinkToActionID and CaseReference. Malformed XML is swallowed: the document stays
    ''' empty, SelectSingleNode finds nothing, and the method does nothing. For example,
    ''' &lt;NewMailData CaseReference="A1"/&gt; links case A1 and, when an inspector is attached,
    ''' refreshes the labels and subject through ShowCaseNumber.
    ''' </summary>
    Public Sub SetDataFromXML(ByVal sXML As String)
        Dim doc As New System.Xml.XmlDocument

        Try
            doc.LoadXml(sXML)
        Catch ex As Exception

        End Try

        Dim nodeNewMailData As System.Xml.XmlElement = Nothing
        Dim attrib As System.Xml.XmlAttribute = Nothing
        Try
            ' Selecting "NewMailData" from the document node only matches the root element, so a
            ' NewMailData element nested deeper is ignored.
            nodeNewMailData = doc.SelectSingleNode("NewMailData")
        Catch exNM As Exception

        End Try
        attrib = Nothing
        If Not nodeNewMailData Is Nothing Then
            ' The action link is applied only when the GROUPEMAILTOACTION setting reads exactly
            ' "True". The case reference below is applied regardless of that setting.
            If RedemptionCode.CheckString(BL.DavSettings.GetDavValue("GROUPEMAILTOACTION")) = "True" Then
                Try
                    attrib = nodeNewMailData.Attributes.GetNamedItem("LinkToActionID")
                Catch
                End Try
                If Not attrib Is Nothing Then
                    SetLinkedActionID(attrib.Value)
                End If
            End If

            ' attrib is cleared again so that, if the CaseReference lookup throws, a
            ' LinkToActionID attribute found above cannot be used as the case reference.
            attrib = Nothing
            Try
                attrib = nodeNewMailData.Attributes.GetNamedItem("CaseReference")
            Catch
            End Try
            If Not attrib Is Nothing Then
                Try
                    ShowCaseNumber(attrib.Value)
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the linked action ID and writes it to the open item as a named string property.
    ''' Nothing happens, not even the field update, when the form has no inspector. A non-numeric
    ''' value leaves mnLinkToActionID unchanged, but the raw text is still written to the item.
    ''' </summary>
    Private Sub SetLinkedActionID(ByVal strLinkedActionID As String)
        If Not (Me.InspectorObj Is Nothing) Then
            Dim oItem As Object = Nothing
            Dim oPA As Outlook.PropertyAccessor = Nothing

            Try
                ' CInt throws on text that is not a whole number or is out of Integer range; the
                ' empty Catch keeps the previous value.
                mnLinkToActionID = CInt(strLinkedActionID)
            Catch
            End Try
            Try
                oItem = Me.InspectorObj.CurrentItem
                If Not oItem Is Nothing Then
                    oPA = oItem.PropertyAccessor
                    ' The property receives the raw input string, not the parsed integer.
                    oPA.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-LinkToActionId}", strLinkedActionID)
                End If
            Catch exGen As Exception
            Finally
                ' The accessor and the item are released in Finally, so they are released whether
                ' or not SetProperty failed.
                If Not oPA Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                    Catch
                    End Try
                    oPA = Nothing
                End If
                If Not oItem Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
                    Catch
                    End Try
                    oItem = Nothing
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Links a case reference, then refreshes the form and the open item's subject. msCaseRef is
    ''' set first so the value is kept even without an inspector. With an inspector, the field is
    ''' emptied, set again from a non-empty input, and passed ByRef to SetClientNameAndDescription,
    ''' which blanks it when the query returns no row. An empty input clears the case and shows the
    ''' "No case selected" labels without changing the subject.
    ''' </summary>
    Private Sub ShowCaseNumber(ByVal strNewCaseRef As String)
        msCaseRef = strNewCaseRef

        If Not (Me.InspectorObj Is Nothing) Then
            Dim oItem As Object = Nothing
            Try
                oItem = Me.InspectorObj.CurrentItem
                If Not oItem Is Nothing Then
                    BL.DavSettings.LoadDavSettings()

                    msCaseRef = String.Empty
                    msCaseDescription = String.Empty

                    Try
                        If Not String.IsNullOrEmpty(strNewCaseRef) Then
                            msCaseRef = strNewCaseRef
                        End If
                    Catch
                    End Try

                    ' The field itself is passed ByRef, so a case the query cannot find is cleared
                    ' from msCaseRef before SetSubject runs.
                    SetClientNameAndDescription(msCaseRef)

                    SetSubject(oItem)
                End If
            Catch exGen As Exception
            Finally
                If Not oItem Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
                    Catch
                    End Try
                    oItem = Nothing
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Updates the case labels and adds the default subject line to the item's subject. An empty
    ''' subject gets the line as is. Otherwise the line is appended after a space only when the
    ''' subject contains neither the case reference nor the line itself, and sSubjectText is not
    ''' "0". For example, with reference R and default line D, the subject "Minutes" becomes
    ''' "Minutes D", while "Minutes R" is left unchanged. Errors are logged, not raised.
    ''' </summary>
    Private Sub SetSubject(ByRef oItem As Object)
        Dim strSubject As String

        Try
            If String.IsNullOrEmpty(msCaseRef) Then
                lblCaseNumber.Text = "No case selected"
                ' String.Replace is case-sensitive, so only the capitalised "Case" in this caption
                ' is replaced by the configured label; the other branch replaces the lowercase
                ' "case".
                btnSelectCase.Text = "Click to select Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel)
            Else
                lblCaseNumber.Text = msCaseRef
                btnSelectCase.Text = "Select a different case".Replace("case", KHWPFMatSearch.Globals.CaseLabel)
            End If

            With oItem
                ' oItem is typed Object, so Subject is resolved late, at run time.
                strSubject = RedemptionCode.CheckString(.Subject)

                'add a ActionCode
                If Not String.IsNullOrEmpty(msCaseRef) Then
                    If String.IsNullOrEmpty(msActionCode) Then
                        msActionCode = "EMI"
                    End If
                End If

                If msCaseRef <> "" Then
                    Dim strNewMsgSubject As String
                    Dim sSubjectText As String = ""

                    ' sSubjectText is passed into GetDefaultSubjectLine. If it holds "0" after the
                    ' call, the line is not appended to an existing subject.
                    strNewMsgSubject = Globals.GetDefaultSubjectLine(msCaseRef, sSubjectText)
                    If strSubject = "" Then
                        .Subject = strNewMsgSubject
                    Else
                        If strSubject.Contains(msCaseRef) = False Then
                            'add the default subject line if a caseref doesn't appear in the subject line
                            If sSubjectText <> "0" Then
                                If strSubject.Contains(strNewMsgSubject) = False Then
                                    .Subject = strSubject & " " & strNewMsgSubject
                                End If
                            End If
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            BL.Debug.DebugMessage(2, "Error in SetSubject : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the client name and description for caseRef with the ClientNameAndDescription
    ''' statement, shows them in the labels, and builds msCaseDescription from the first row.
    ''' caseRef is ByRef: when the result has no tables or no rows, it is set to an empty string,
    ''' which also clears the caller's field, and both labels show "*". Example: reference A1,
    ''' CLNAME "ClientX" and Description "Lease" give "[A1 ] ClientX Lease".
    ''' </summary>
    Private Sub SetClientNameAndDescription(ByRef caseRef As String)
        Dim oData As GalvoNix.KHData
        Dim sSQL As String
        Dim sDS As DataSet
        Dim dr As DataRow

        ' An empty reference resets the labels and returns before any data object is created.
        If String.IsNullOrEmpty(caseRef) Then
            lblCaseNumber.Text = "No " & KHWPFMatSearch.Globals.CaseLabel & " selected"
            lblClientName.Text = "*"
            lblMatterDescription.Text = "*"
            Exit Sub
        End If

        lblCaseNumber.Text = caseRef

        oData = BL.DBManager.GetGalvoNixObject()

        Try
            sSQL = ""
            sSQL = Globals.GetSQLStatement("ClientNameAndDescription", New String() {caseRef})
            sDS = Nothing
            ' The statement runs outside a transaction, and the result is then checked layer by
            ' layer.
            sDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
            dr = Nothing
            If Not (sDS Is Nothing) Then
                ' The four guards below each handle one empty shape of the result: no tables
                ' collection, zero tables, no rows collection, or zero rows. Each disposes the
                ' dataset, blanks caseRef and the labels, releases the data object and returns.
                If sDS.Tables Is Nothing Then
                    sDS.Dispose()
                    sDS = Nothing
                    caseRef = ""
                    lblClientName.Text = "*"
                    lblMatterDescription.Text = "*"
                    BL.DBManager.KillKHDataObject(oData)
                    oData = Nothing
                    Exit Sub
                End If
                If sDS.Tables.Count = 0 Then
                    sDS.Dispose()
                    sDS = Nothing
                    caseRef = ""
                    lblClientName.Text = "*"
                    lblMatterDescription.Text = "*"
                    BL.DBManager.KillKHDataObject(oData)
                    oData = Nothing
                    Exit Sub
                End If
                If sDS.Tables(0).Rows Is Nothing Then
                    sDS.Dispose()
                    sDS = Nothing
                    caseRef = ""
                    lblClientName.Text = "*"
                    lblMatterDescription.Text = "*"
                    BL.DBManager.KillKHDataObject(oData)
                    oData = Nothing
                    Exit Sub
                End If
                If sDS.Tables(0).Rows.Count = 0 Then
                    sDS.Dispose()
                    sDS = Nothing
                    caseRef = ""
                    lblClientName.Text = "*"
                    lblMatterDescription.Text = "*"
                    BL.DBManager.KillKHDataObject(oData)
                    oData = Nothing
                    Exit Sub
                End If
                ' Only the first row is used if the statement returns several.
                dr = sDS.Tables(0).Rows(0)
                lblClientName.Text = dr.Item("CLNAME").ToString.Trim
                lblMatterDescription.Text = dr.Item("Description").ToString.Trim

                ' The space before the closing bracket is part of the text that the attachment
                ' dialog receives.
                msCaseDescription = "[" + caseRef + " ] " + dr.Item("CLNAME").ToString.Trim & " " & dr.Item("Description").ToString.Trim

            End If
        Catch ex As Exception
            ' On a query error the labels show "*", but caseRef is kept, unlike on the
            ' empty-result paths.
            BL.Debug.DebugMessage(2, "Error in SetClientNameAndDescription : " & ex.Message)
            lblClientName.Text = "*"
            lblMatterDescription.Text = "*"
        End Try
        ' This release is reached after a filled result or an error; the early exits release the
        ' object themselves.
        BL.DBManager.KillKHDataObject(oData)
        oData = Nothing
    End Sub

    ''' <summary>
    ''' Same value as CaseReference; never returns Nothing.
    ''' </summary>
    Public Function GetCaseNumber() As String
        If String.IsNullOrEmpty(msCaseRef) Then
            Return ""
        Else
            Return msCaseRef
        End If
    End Function

    ''' <summary>
    ''' Empty until a case lookup or the matter search has filled it, and emptied again when the
    ''' case is unlinked.
    ''' </summary>
    Public Function GetCaseDescription() As String
        Return msCaseDescription
    End Function

    ''' <summary>
    ''' Shows the advanced matter search, seeded with sSubject, and returns the chosen matter
    ''' number, or an empty string on cancel or error. It does not change msCaseRef; the caller
    ''' stores the result. When a matter is chosen, it records it as the handler's most recent
    ''' matter and sets msCaseDescription from the chosen row.
    ''' </summary>
    Public Function GetMatterNumber(ByVal sSubject As String) As String
        Dim oCase As KHWPFMatSearch.MatSearch
        Dim bCancelled As Boolean
        Dim oDoc As Xml.XmlDocument = Nothing
        Dim oRow As KHWPFMatSearch.MatterListEntry = Nothing
        Dim oKHData As GalvoNix.KHData = Nothing
        Dim oList As List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim entry As KHWPFMatSearch.MatterSearchChoice
        Dim strPrefix As String
        Dim hwnd As IntPtr
        Dim sSQL As String
        Dim sHandler As String
        Dim sMatter As String

        Try
            ' A data object is opened with the current handler code for the length of the search
            ' and closed right after it. The search component receives the same handler code
            ' through its shared msCurrentHandler.
            oKHData = New GalvoNix.KHData
            oKHData.ApplicationName("KHFramework")
            oKHData.CurrentHandlerCode = IOManager.GetHandlerCode
            KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = IOManager.GetHandlerCode
            oCase = New KHWPFMatSearch.MatSearch
            oList = New List(Of KHWPFMatSearch.MatterSearchChoice)
            ' The search gets a single button choice, "Ok", marked as the default.
            entry = New KHWPFMatSearch.MatterSearchChoice
            entry.ButtonOption = "Ok"
            entry.DefaultOption = True
            oList.Add(entry)
            strPrefix = Globals.GetSitePrefix.Trim
            ' When a site prefix is configured, the subject only seeds the search if it contains
            ' that prefix, ignoring case; otherwise the search opens empty. For prefix "AB", the
            ' subject "Re: ab-12" is kept and "Hello" is dropped.
            If strPrefix <> "" Then
                If sSubject.IndexOf(strPrefix, 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    sSubject = ""
                End If
            End If
            hwnd = IntPtr.Zero
            Try
                ' The handle of Outlook's active window is passed to the search. If the handle
                ' cannot be read, IntPtr.Zero is passed instead.
                hwnd = OLEWindow.GetHwnd(BL.OutlookCode.objOutlookApp.ActiveWindow)
            Catch
            End Try
            ' Reprocessing is paused while the modal search is open. The Catch below also clears
            ' the flag if the search throws.
            EventHandler.PauseReprocessing = True
            oCase.AdvancedMatterSearchForFramework(Nothing, hwnd, IOManager.GetHandlerCode, sSubject, String.Empty, bCancelled, oList, oRow,
                                                    False, False, False, False, BL.DBManager.DocFolderDefaultRootName, oDoc)
            EventHandler.PauseReprocessing = False
            oCase = Nothing
            oKHData.CloseConnection()
            oKHData = Nothing
            If Not bCancelled Then

                'Record most recent matter
                sHandler = IOManager.GetHandlerCode()
                sMatter = oRow.Matter
                ' The recent-matter record is skipped when the handler code or the matter is
                ' empty. A failing statement is ignored, so it does not block the selection.
                If Not String.IsNullOrEmpty(sHandler) AndAlso Not String.IsNullOrEmpty(sMatter) Then
                    sSQL = Globals.GetSQLStatement("SetRecentMatter", New String() {sHandler, oRow.Matter})
                    Dim kd As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject()
                    Try
                        kd.ExecuteStatement(sSQL, True)
                    Catch
                    End Try
                    BL.DBManager.KillKHDataObject(kd)
                    kd = Nothing
                End If

                ' Same "[ref ] name description" shape as SetClientNameAndDescription, but built
                ' from the search row. btnSelectCase_Click clears it again and lets ShowCaseNumber
                ' rebuild it from the database.
                msCaseDescription = "[" + oRow.Matter + " ] " + oRow.Name + " " + oRow.Description

                Return oRow.Matter
            Else
                Return ""
            End If

        Catch ex As Exception
            ' Any error resets the pause flag, closes the search connection and returns an empty
            ' string, the same result as a cancel.
            EventHandler.PauseReprocessing = False
            If Not oKHData Is Nothing Then
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                oKHData = Nothing
            End If
            BL.Debug.DebugMessage(2, "Error in GetMatterNumber : " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the designer controls, hosts the WPF SendTopControl in ElementHost1, and puts the
    ''' configured case and associate labels into the button captions. Each step has its own Try, so
    ''' a failure is logged and the later steps still run.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        BL.Debug.DebugMessage(2, "frmSendTop_New, enter")

        ' This call is required by the Windows Form Designer.
        Try
            InitializeComponent()

            'Include any initialization after the InitializeComponent() call.
            BL.Debug.DebugMessage(2, "frmSendTop_New, component initialized")
        Catch exComp As Exception
            BL.Debug.DebugMessage(2, "frmSendTop_New, component initialization failure", exComp)
        End Try

        Try
            moSTC2 = New LorroRix.SendTopControl()
            Me.ElementHost1.Child = moSTC2
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "frmSendTop_New, set SendTopControl", ex)
        End Try

        Try
            ' Only the lowercase "case" in the designer caption is replaced, because Replace is
            ' case-sensitive.
            btnSelectCase.Text = btnSelectCase.Text.Replace("case", KHWPFMatSearch.Globals.CaseLabel)
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "frmSendTop_New, set btnSelectCase.Text", ex)
        End Try

        Try
            btnSelectAssociates.Text = btnSelectAssociates.Text.Replace("Associate", KHWPFMatSearch.Globals.AssociateLabel)
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "frmSendTop_New, set btnSelectAssociates.Text", ex)
        End Try

        ' The click handlers are attached here rather than through Handles clauses. Adding Handles
        ' to these methods as well would make each click run them twice.
        AddHandler btnSelectCase.Click, AddressOf btnSelectCase_Click
        AddHandler btnSelectAssociates.Click, AddressOf btnSelectAssociates_Click
        AddHandler btnSelectAttachments.Click, AddressOf btnSelectAttachments_Click
        AddHandler LinkLabel2.LinkClicked, AddressOf LinkLabel2_LinkClicked
    End Sub

    ''' <summary>
    ''' Arms the load timer unless StartDTShow has already run for this showing. ADXBeforeFormShow
    ''' does the same, and mbFormShow stops the two from arming it twice.
    ''' </summary>
    Private Sub frmSendTop_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not (mbFormShow) Then StartDTShow()
    End Sub

    ''' <summary>
    ''' Unlinks the case. It clears the fields, resets the labels, and removes each case-related
    ''' named property from the open mail item. Each property is removed inside its own Try, so one
    ''' failure does not stop the rest.
    ''' </summary>
    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        msCaseRef = ""
        msCaseDescription = ""

        Try
            ' With an empty reference, ShowCaseNumber resets the labels and leaves the subject
            ' text as it is.
            ShowCaseNumber(msCaseRef)
        Catch
        End Try

        Try
            If Me Is Nothing Then Exit Sub
            If Me.InspectorObj Is Nothing Then Exit Sub
            ' Only an Inspector whose current item is a MailItem is processed; for other items the
            ' property clean-up is skipped.
            If Not (TypeOf Me.InspectorObj Is Microsoft.Office.Interop.Outlook.Inspector) Then Exit Sub
            If (TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Nothing) Then Exit Sub
            If Not (TypeOf TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem) Then Exit Sub

            Dim oMsg As Microsoft.Office.Interop.Outlook.MailItem = TryCast(TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
            Dim oPA As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing

            ' oPA can remain Nothing here; each call below is wrapped, so errors from a missing
            ' accessor are caught.
            Try
                oPA = oMsg.PropertyAccessor
            Catch ex As Exception
            End Try

            Try
                ' Each property name is handled in two forms, with and without the X- prefix, and
                ' is dropped only when it currently holds a non-empty value.
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/ClientName}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/ClientName}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ClientName}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ClientName}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/Case}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/Case}")
                End If
            Catch exN As Exception
            End Try

            Try
                If Not String.IsNullOrEmpty(BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-Case}")) Then
                    BL.OutlookCode.DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-Case}")
                End If
            Catch exN As Exception
            End Try

            BL.OutlookCode.DeleteOptionalIMAPHeaders(oPA)


            ' The accessor is released explicitly; oMsg is only set to Nothing.
            If Not (oPA Is Nothing) Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                Catch
                End Try
                oPA = Nothing
            End If

            oMsg = Nothing

        Catch exNull As Exception
        End Try

        Try
            ' Runs even when there is no inspector or the clean-up failed, so in those cases the
            ' labels also end in the unlinked state.
            Call SetClientNameAndDescription(String.Empty)
        Catch exHdl As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a case through the matter search and links it to the open mail item. When
    ''' MustReset is set, the settings and logon state is first reset and rebuilt. The method exits
    ''' without picking if settings, database compatibility, blob storage or logon fail.
    ''' btnSelectAttachments_Click and btnSelectAssociates_Click open with the same reset block, so
    ''' a change to it has to be made in all three.
    ''' </summary>
    Private Sub btnSelectCase_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim strMatterSubject As String
        Dim sSubject As String
        Dim strMatterNo As String

        ' The cached state is reset first: the Azure address, the data layer, logon, shared
        ' settings and network security. Logon and the settings reload come after the reset.
        If DalvaNia.BL.DBManager.MustReset Then
            DalvaNia.AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If Not DalvaNia.AddinModule.GetGlobalOutlookSettings() Then Exit Sub
            If Not DalvaNia.BL.DBManager.IsDBCompatible() Then Exit Sub
            If Not DalvaNia.Globals.CheckAzureBlobStorage() Then Exit Sub
            ' If logon left no handler, the handler code is taken from a new data object. Failing
            ' that, a second logon with the add-in name and the Azure address is tried. Without a
            ' handler the user is told and nothing more happens.
            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Dim kd As GalvoNix.KHData = Nothing
                Dim bDoneLogon As Boolean = False
                Try
                    kd = DalvaNia.BL.DBManager.GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(kd.CurrentHandlerCode) Then
                        LogonHandler.sHandler = kd.CurrentHandlerCode
                        bDoneLogon = True
                    Else
                        Try
                            LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", DalvaNia.AddinModule.AzureEmailAddress)
                            If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                bDoneLogon = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    If Not kd Is Nothing Then
                        Try
                            kd.Dispose()
                        Catch
                        End Try
                        kd = Nothing
                    End If
                End Try
                If Not bDoneLogon Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If

            Try
                Globals.SetAddinLocation()
            Catch exSet As Exception
            End Try
        End If

        ' A case can only be picked for a MailItem open in an Inspector; otherwise the click does
        ' nothing beyond the reset above.
        If Not (Me.InspectorObj Is Nothing) Then
            If (TypeOf Me.InspectorObj Is Microsoft.Office.Interop.Outlook.Inspector) Then
                If Not (TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Nothing) Then
                    If (TypeOf TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem) Then
                        If Globals.gbOffline Then
                            ' DefaultButton2 makes No the default answer, so pressing Enter stays
                            ' offline.
                            If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "You are working Offline") = MsgBoxResult.Yes Then
                                Globals.gbOffline = False
                            End If
                        End If

                        ' If the connection cannot be opened, offline mode is set even after the
                        ' user answered Yes.
                        If Not DalvaNia.BL.DBManager.OpenDBConnection Then
                            Globals.gbOffline = True
                        End If

                        If Not Globals.gbOffline Then
                            Dim oMsg As Microsoft.Office.Interop.Outlook.MailItem = TryCast(TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                            Try
                                ' The current subject seeds the matter search; if it cannot be
                                ' read, an empty subject is used.
                                strMatterSubject = RedemptionCode.CheckString(oMsg.Subject)
                            Catch
                                strMatterSubject = ""
                            End Try
                            oMsg = Nothing
                            sSubject = strMatterSubject
                            strMatterNo = GetMatterNumber(sSubject)
                            ' A cancelled or failed search returns an empty string, and the
                            ' current case is kept.
                            If Not (String.IsNullOrEmpty(strMatterNo)) Then
                                msCaseRef = strMatterNo
                                ' The description is cleared so that ShowCaseNumber rebuilds it
                                ' from the database for the new case.
                                msCaseDescription = ""
                                ShowCaseNumber(msCaseRef)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the shared reset and logon sequence when MustReset is set, then opens the attachment
    ''' picker.
    ''' </summary>
    Private Sub btnSelectAttachments_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If DalvaNia.BL.DBManager.MustReset Then
            DalvaNia.AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If Not DalvaNia.AddinModule.GetGlobalOutlookSettings() Then Exit Sub
            If Not DalvaNia.BL.DBManager.IsDBCompatible() Then Exit Sub
            If Not DalvaNia.Globals.CheckAzureBlobStorage() Then Exit Sub
            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Dim kd As GalvoNix.KHData = Nothing
                Dim bDoneLogon As Boolean = False
                Try
                    kd = DalvaNia.BL.DBManager.GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(kd.CurrentHandlerCode) Then
                        LogonHandler.sHandler = kd.CurrentHandlerCode
                        bDoneLogon = True
                    Else
                        Try
                            LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", DalvaNia.AddinModule.AzureEmailAddress)
                            If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                bDoneLogon = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    If Not kd Is Nothing Then
                        Try
                            kd.Dispose()
                        Catch
                        End Try
                        kd = Nothing
                    End If
                End Try
                If Not bDoneLogon Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If

            Try
                Globals.SetAddinLocation()
            Catch exSet As Exception
            End Try
        End If
        DoSelectAttachments()
    End Sub

    ''' <summary>
    ''' Opens the WPF attachment picker for the linked case on the add-in's dispatcher thread. First
    ''' it checks the online state, gets a data object, loads the PDF and track-changes settings,
    ''' and requires a case. It then clears old temp subfolders, creates a new one and builds the
    ''' dialog. Document classes come from the database, followed by the fixed document types. The
    ''' dialog is shown modally, after which the shared references and the temp folder are cleared.
    ''' The outer Finally releases the data object on every exit from its Try.
    ''' </summary>
    Private Sub DoSelectAttachments()
        If Not (Me.InspectorObj Is Nothing) Then
            If (TypeOf Me.InspectorObj Is Microsoft.Office.Interop.Outlook.Inspector) Then
                If Not (TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Nothing) Then
                    If (TypeOf TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem) Then

                        Globals.SetAddinLocation()

                        If Globals.gbOffline Then
                            If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "You are working Offline") = MsgBoxResult.Yes Then
                                Globals.gbOffline = False
                            End If
                        End If

                        ' If no data object can be created, offline mode is set. In offline mode
                        ' any object obtained is released at once.
                        Dim oData As GalvoNix.KHData = DalvaNia.BL.DBManager.GetGalvoNixObject()
                        If oData Is Nothing Then
                            Globals.gbOffline = True
                        End If
                        If Globals.gbOffline AndAlso Not oData Is Nothing Then
                            DalvaNia.BL.DBManager.KillKHDataObject(oData)
                            oData = Nothing
                        End If

                        If Not Globals.gbOffline Then

                            Try
                                Dim bConvertToPDF As Boolean
                                Dim bIncludeTrackChanges As Boolean
                                Dim sCaseRef As String

                                BL.DavSettings.LoadDavSettings()

                                ' Each option is on only when its setting is exactly "True".
                                If BL.DavSettings.GetDavValue("CONVERTTOPDF") = "True" Then
                                    bConvertToPDF = True
                                Else
                                    bConvertToPDF = False
                                End If

                                If BL.DavSettings.GetDavValue("INCLUDETRACKCHANGES") = "True" Then
                                    bIncludeTrackChanges = True
                                Else
                                    bIncludeTrackChanges = False
                                End If

                                sCaseRef = GetCaseNumber()

                                ' With no case linked, the method warns and returns before any
                                ' folder or dialog work.
                                If String.IsNullOrEmpty(sCaseRef) Then
                                    DalvaNia.BL.DBManager.KillKHDataObject(oData)
                                    oData = Nothing
                                    System.Windows.MessageBox.Show("Cannot select attachments" & vbCrLf & "No case selected" & vbCrLf & "Please select a case first", Globals.ApplicationName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                                    Exit Sub
                                End If


                                Dim sSQL As String
                                Dim DS As DataSet
                                Dim DR As DataRow
                                Dim oDH As LorroRix.DispatcherHost
                                Dim docClass As LorroRix.DocumentClass
                                Dim docType As LorroRix.CaseDocumentType

                                Try

                                    Dim sFolders() As String = Nothing
                                    Try
                                        ' Each existing subfolder of the temp path is cleared
                                        ' before a new folder is created. Errors on a single
                                        ' folder are ignored.
                                        sFolders = System.IO.Directory.GetDirectories(Globals.EvlavelTempFolderPath)
                                    Catch
                                    End Try
                                    If Not sFolders Is Nothing Then
                                        For Each s As String In sFolders
                                            Try
                                                If System.IO.Directory.Exists(s.ToString) Then
                                                    Try
                                                        Globals.ClearFolder(s.ToString, True, 2)
                                                    Catch
                                                    End Try
                                                End If
                                            Catch
                                            End Try
                                        Next
                                    End If
                                Catch
                                End Try

                                ' Sets the temporary folder that is used to store the 
                                ' attachments temporarily
                                msTempFolder = Globals.CreateATempFolder("", 0)

                                ' Assigning the WithEvents field hooks the item's PropertyChange
                                ' event to MailPropertyChange from this point on.
                                moMailItem = TryCast(TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                                oDH = DalvaNia.AddinModule.oDH
                                ' WPF windows belong to the thread that creates them, so the
                                ' dialog is created and all its members are set inside
                                ' Dispatcher.Invoke on oDH's thread. Invoke waits for the delegate
                                ' to finish, so each block has completed before the next line here
                                ' runs.
                                oDH.Dispatcher.Invoke(
                                    Sub()
                                        EventHandler.m_fAddCaseAtt = New LorroRix.AddCaseAttachmentsFmw(KHWPFMatSearch.Globals.CaseLabel, FileSharingGlobals.FileSharingEnabled, KHWPFMatSearch.Globals.RemoveTrackReference)
                                        ' EventHandler.moLinksAdded and this form now refer to the
                                        ' same object, whose LinksAdded flag MailPropertyChange
                                        ' checks.
                                        EventHandler.moLinksAdded = Me.moLinksAdded
                                        Dim hwnd As IntPtr = OLEWindow.GetHwnd(Me.InspectorObj)
                                        Dim oH As New Windows.Interop.WindowInteropHelper(EventHandler.m_fAddCaseAtt)
                                        ' The inspector's window becomes the owner of the WPF
                                        ' dialog.
                                        oH.Owner = hwnd
                                        EventHandler.m_fAddCaseAtt.UseDocFolders = BL.DBManager.UseDocFolders
                                        EventHandler.m_fAddCaseAtt.msTempFolder = Me.msTempFolder
                                        EventHandler.m_fAddCaseAtt.InspectorObj = Me.InspectorObj
                                        EventHandler.m_fAddCaseAtt.ConvertToPDF = bConvertToPDF
                                        EventHandler.m_fAddCaseAtt.IncludeTrackChanges = bIncludeTrackChanges
                                        EventHandler.m_fAddCaseAtt.oMailItem = TryCast(TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                                        EventHandler.m_fAddCaseAtt.CaseRef = sCaseRef
                                        EventHandler.m_fAddCaseAtt.CaseDesc = Me.GetCaseDescription
                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)

                                DR = Nothing
                                DS = Nothing

                                oDH.Dispatcher.Invoke(
                                    Sub()
                                        EventHandler.m_fAddCaseAtt.colDocumentClasses = New List(Of LorroRix.DocumentClass)
                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)

                                Try
                                    sSQL = Globals.GetSQLStatement("ListDocumentClasses", New String() {sCaseRef})
                                    If oData Is Nothing Then
                                        oData = DalvaNia.BL.DBManager.GetGalvoNixObject()
                                    End If
                                    DS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
                                    ' Rows with an empty CLASSCODE are skipped. Each class is
                                    ' added through the dispatcher, and because Invoke waits, the
                                    ' lambda reads docClass before the next row reassigns it.
                                    For i As Integer = 0 To DS.Tables(0).Rows.Count - 1
                                        DR = DS.Tables(0).Rows(i)
                                        If Not (DR.Item("CLASSCODE") = "") Then

                                            docClass = New LorroRix.DocumentClass
                                            docClass.Selected = False
                                            docClass.Code = DR.Item("CLASSCODE")
                                            docClass.Description = DR.Item("CLASSDESCRIPTION")
                                            oDH.Dispatcher.Invoke(
                                                Sub()
                                                    EventHandler.m_fAddCaseAtt.colDocumentClasses.Add(docClass)
                                                End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                                        End If

                                    Next
                                Catch ex As Exception
                                    ' If the class query fails, the half-built dialog is closed
                                    ' and dropped and the method returns. Finally still disposes
                                    ' the dataset, and the outer Finally releases oData again.
                                    DR = Nothing
                                    DS = Nothing
                                    DalvaNia.BL.DBManager.KillKHDataObject(oData)
                                    oData = Nothing
                                    BL.Debug.DebugMessage(2, "8. Error in DoSelectAttachments " & ex.Message)
                                    oDH.Dispatcher.Invoke(
                                        Sub()
                                            Try
                                                If Not EventHandler.m_fAddCaseAtt Is Nothing Then
                                                    Try
                                                        EventHandler.m_fAddCaseAtt.Close()
                                                    Catch
                                                    End Try
                                                    Try
                                                        EventHandler.m_fAddCaseAtt = Nothing
                                                    Catch
                                                    End Try
                                                End If
                                            Catch
                                            End Try
                                        End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                                    Exit Sub
                                Finally
                                    If Not DS Is Nothing Then
                                        Try
                                            DS.Dispose()
                                        Catch
                                        End Try
                                        DS = Nothing
                                    End If
                                End Try


                                ' GET DOCUMENT TYPES
                                oDH.Dispatcher.Invoke(
                                    Sub()
                                        ' Nine fixed document types. All are preselected except
                                        ' Multimedia File, and except Image File unless
                                        ' IGNOREIMAGESATT is exactly "False".
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes = New List(Of LorroRix.CaseDocumentType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "Adobe PDF"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "Excel Spreadsheet"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        If BL.DavSettings.GetDavValue("IGNOREIMAGESATT") = "False" Then
                                            docType.Selected = True
                                        Else
                                            docType.Selected = False
                                        End If
                                        docType.Description = "Image File"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = False
                                        docType.Description = "Multimedia File"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "Outlook Message"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "PowerPoint"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "WinZip (archive)"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "Word Document"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        docType = New LorroRix.CaseDocumentType
                                        docType.Selected = True
                                        docType.Description = "Other"
                                        EventHandler.m_fAddCaseAtt.colDocumentTypes.Add(docType)
                                        EventHandler.m_fAddCaseAtt.Sorting = "8"
                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)

                                ' The pause is set here and cleared on the dispatcher after the
                                ' dialog closes.
                                EventHandler.PauseReprocessing = True

                                Dim bLoop As Boolean = True
                                ' The dialog is shown until it closes normally. An exception with
                                ' this HResult whose message lacks "closed" shows the preview
                                ' notice, hides the dialog and loops to show it again. The same
                                ' HResult with "closed" in the message ends the loop quietly. Any
                                ' other exception is rethrown to the outer catch, which logs it.
                                While bLoop
                                    Try
                                        oDH.Dispatcher.Invoke(
                                            Sub()
                                                EventHandler.m_fAddCaseAtt.ShowDialog()
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                                        bLoop = False
                                    Catch exShow As Exception
                                        If exShow.HResult = -2146233079 And exShow.Message.ToLower.IndexOf("closed") = -1 Then
                                            MsgBox("The document you selected cannot currently be Previewed." & vbCrLf & vbCrLf & "You can continue without previewing." & vbCrLf & vbCrLf & "If your version of Outlook allows, go to File - Options and select" & vbCrLf & """Optimize for Compatibility""" & vbCrLf & "in the User Interface Options section on the General tab", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Cannot Preview")
                                            oDH.Dispatcher.Invoke(
                                                    Sub()
                                                        EventHandler.m_fAddCaseAtt.Hide()
                                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                                        ElseIf (exShow.HResult = -2146233079) Then
                                            bLoop = False
                                        Else
                                            bLoop = False
                                            Throw exShow
                                        End If
                                    End Try
                                End While

                                ' The shared dialog references are dropped on the dispatcher
                                ' thread once the dialog has closed.
                                oDH.Dispatcher.Invoke(
                                    Sub()
                                        EventHandler.PauseReprocessing = False
                                        EventHandler.m_fAddCaseAtt = Nothing
                                        EventHandler.moLinksAdded = Nothing
                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)

                                Try
                                    ' The temp folder is emptied and the field reset, so the next
                                    ' run creates a new folder.
                                    If Not String.IsNullOrEmpty(Me.msTempFolder) AndAlso IO.Directory.Exists(Me.msTempFolder) Then
                                        Globals.ClearFolder(Me.msTempFolder, True, 2)
                                    End If
                                Catch
                                End Try
                                Me.msTempFolder = ""

                            Catch ex As System.Exception
                                ' Errors are logged and the folder path is forgotten.
                                msTempFolder = ""
                                BL.Debug.DebugMessage(2, "Error in Select Attachments " & ex.Message)
                            Finally
                                DalvaNia.BL.DBManager.KillKHDataObject(oData)
                                oData = Nothing
                            End Try
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the same reset and logon sequence as btnSelectCase_Click, then the associate picker.
    ''' </summary>
    Private Sub btnSelectAssociates_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If DalvaNia.BL.DBManager.MustReset Then
            DalvaNia.AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If Not DalvaNia.AddinModule.GetGlobalOutlookSettings() Then Exit Sub
            If Not DalvaNia.BL.DBManager.IsDBCompatible() Then Exit Sub
            If Not DalvaNia.Globals.CheckAzureBlobStorage() Then Exit Sub
            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Dim kd As GalvoNix.KHData = Nothing
                Dim bDoneLogon As Boolean = False
                Try
                    kd = DalvaNia.BL.DBManager.GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(kd.CurrentHandlerCode) Then
                        LogonHandler.sHandler = kd.CurrentHandlerCode
                        bDoneLogon = True
                    Else
                        Try
                            LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", DalvaNia.AddinModule.AzureEmailAddress)
                            If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                bDoneLogon = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    If Not kd Is Nothing Then
                        Try
                            kd.Dispose()
                        Catch
                        End Try
                        kd = Nothing
                    End If
                End Try
                If Not bDoneLogon Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If

            Try
                Globals.SetAddinLocation()
            Catch exSet As Exception
            End Try
        End If
        DoSelectAssociates()
    End Sub

    ''' <summary>
    ''' Lets the user choose case associates as recipients. It copies the current To, CC and BCC
    ''' recipients as SMTP addresses into a MailRecipientList, then gives that list and the case's
    ''' associates to the dialog. On confirmation it removes every recipient and re-adds them from
    ''' the same list object that was handed to the dialog. Cancel leaves the recipients unchanged.
    ''' </summary>
    Private Sub DoSelectAssociates()
        Dim strMatterNo As String
        Dim myAssociateList As List(Of LorroRix.CaseAssociate)
        Dim frmSCA As LorroRix.SelectCaseAssociates
        Dim moCurrentRecList As LorroRix.MailRecipientList
        Dim sAddr As String
        Dim oObj As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oMsg As Microsoft.Office.Interop.Outlook.MailItem = Nothing


        Globals.SetAddinLocation()

        If Globals.gbOffline Then
            If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "You are working Offline") = MsgBoxResult.Yes Then
                Globals.gbOffline = False
            End If
        End If

        ' If the database connection cannot be opened, offline mode is set and the method does
        ' nothing more.
        If Not DalvaNia.BL.DBManager.OpenDBConnection Then
            Globals.gbOffline = True
        End If

        If Not Globals.gbOffline Then

            Try
                strMatterNo = GetCaseNumber()
                If String.IsNullOrEmpty(strMatterNo) Then
                    MessageBox.Show("Cannot select " & KHWPFMatSearch.Globals.AssociateLabel & "s" & vbCrLf & "No " & KHWPFMatSearch.Globals.CaseLabel & " selected" & vbCrLf & "Please select a " & KHWPFMatSearch.Globals.CaseLabel & " first", Globals.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                Dim strMatterDescription As String = GetCaseDescription()


                frmSCA = New LorroRix.SelectCaseAssociates(KHWPFMatSearch.Globals.CaseLabel)

                moCurrentRecList = New LorroRix.MailRecipientList

                ' The form's inspector is used first; if it is not an Inspector, Outlook's active
                ' inspector is used instead.
                oObj = TryCast(Me.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector)
                If oObj Is Nothing Then
                    oObj = BL.OutlookCode.objOutlookApp.ActiveInspector
                End If

                ' CType throws if the current item is not a MailItem; the catch below logs the
                ' error.
                oMsg = CType(oObj.CurrentItem, Outlook.MailItem)

                ' Recipients are sorted into the three lists by type. A recipient whose SMTP
                ' address cannot be read is left out.
                For Each oRec As Microsoft.Office.Interop.Outlook.Recipient In oMsg.Recipients
                    If oRec.Type = Outlook.OlMailRecipientType.olTo Then
                        Try
                            moCurrentRecList.ToList.Add(BL.OutlookCode.GetRecipientSMTPAddress(oRec))
                        Catch ex As Exception
                        End Try
                    End If
                    If oRec.Type = Outlook.OlMailRecipientType.olCC Then
                        Try
                            moCurrentRecList.CCList.Add(BL.OutlookCode.GetRecipientSMTPAddress(oRec))
                        Catch ex As Exception
                        End Try
                    End If
                    If oRec.Type = Outlook.OlMailRecipientType.olBCC Then
                        Try
                            moCurrentRecList.BCCList.Add(BL.OutlookCode.GetRecipientSMTPAddress(oRec))
                        Catch ex As Exception
                        End Try
                    End If
                Next

                frmSCA.CurrentRecList = moCurrentRecList

                myAssociateList = BL.DBManager.GetAssociates(strMatterNo)
                frmSCA.associateList = myAssociateList
                EventHandler.PauseReprocessing = True
                ' Modal; reprocessing stays paused while the dialog is open.
                frmSCA.ShowDialog()

                EventHandler.PauseReprocessing = False

                If frmSCA.Cancelled = True Then
                    If Not (oObj Is Nothing) Then
                        oObj = Nothing
                    End If
                    If Not (oMsg Is Nothing) Then
                        oMsg = Nothing
                    End If
                    Exit Sub
                End If
                'now to add associates
                Do While oMsg.Recipients.Count > 0
                    ' Outlook collections are 1-based and shift down on removal, so removing index
                    ' 1 until Count is 0 empties the list.
                    oMsg.Recipients.Remove(1)
                Loop

                For Each sAddr In moCurrentRecList.ToList
                    ' Add returns the new Recipient, and its Type is set in the same statement.
                    oMsg.Recipients.Add(sAddr).Type = Outlook.OlMailRecipientType.olTo
                Next
                For Each sAddr In moCurrentRecList.CCList
                    oMsg.Recipients.Add(sAddr).Type = Outlook.OlMailRecipientType.olCC
                Next
                For Each sAddr In moCurrentRecList.BCCList
                    oMsg.Recipients.Add(sAddr).Type = Outlook.OlMailRecipientType.olBCC
                Next

                'need to run through and make sure all the addresses are valid
                oMsg.Recipients.ResolveAll()
                If Not (oObj Is Nothing) Then
                    oObj = Nothing
                End If
                If Not (oMsg Is Nothing) Then
                    oMsg = Nothing
                End If
            Catch ex As System.Exception
                BL.Debug.DebugMessage(2, "Error in Select Associates " & ex.Message)
                Try
                    If Not (oObj Is Nothing) Then
                        oObj = Nothing
                    End If
                    If Not (oMsg Is Nothing) Then
                        oMsg = Nothing
                    End If
                Catch
                End Try
                ' Only the error path forces a garbage collection.
                System.GC.Collect()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on every property change of the item hooked in DoSelectAttachments, but acts only while
    ''' a mail item is open and LinksAdded is True. It joins the recipient addresses with ";" and
    ''' shows a warning each time that string changes. For example, if msLastRecipients is "A;B" and
    ''' a removal leaves "A", the warning shows and "A" is stored; a later change to another
    ''' property leaves recipients at "A" and shows nothing. Since msLastRecipients starts empty,
    ''' the first check after links are added warns whenever there are recipients.
    ''' </summary>
    Private Sub MailPropertyChange(ByVal Name As String) Handles moMailItem.PropertyChange
        Dim bDoWarning As Boolean = False
        Dim oMailItem As Outlook.MailItem
        Dim strAddresses As String

        If Not (Me.InspectorObj Is Nothing) AndAlso Not (TryCast(Me.InspectorObj, Outlook.Inspector).CurrentItem Is Nothing) AndAlso
           TypeOf TryCast(Me.InspectorObj, Outlook.Inspector).CurrentItem Is Outlook.MailItem AndAlso
           Not Me.moLinksAdded Is Nothing AndAlso Me.moLinksAdded.LinksAdded Then
            oMailItem = TryCast(TryCast(Me.InspectorObj, Outlook.Inspector).CurrentItem, Outlook.MailItem)

            ' With no recipients, the stored string is not updated and no warning is shown.
            If Not oMailItem.Recipients Is Nothing AndAlso oMailItem.Recipients.Count > 0 Then
                strAddresses = String.Empty
                For Each oRec As Object In oMailItem.Recipients
                    Dim sAddr As String = String.Empty
                    Try
                        ' A recipient whose address cannot be read is skipped and does not count
                        ' in the comparison.
                        sAddr = BL.OutlookCode.GetRecipientAddress(CType(oRec, Outlook.Recipient))
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sAddr) Then
                        If Not String.IsNullOrEmpty(strAddresses) Then
                            strAddresses = strAddresses & ";"
                        End If
                        strAddresses = strAddresses & sAddr
                    End If
                Next
                If strAddresses <> Me.msLastRecipients Then
                    bDoWarning = True
                    Me.msLastRecipients = strAddresses
                End If

            End If
            If bDoWarning AndAlso Not Me.moLinksAdded Is Nothing AndAlso Me.moLinksAdded.LinksAdded Then

                Dim oRPW As New LorroRix.RecipientLinkWarningDialog()
                ' When DoNotShowAgain is set, the dialog is skipped, but msLastRecipients has
                ' already been updated.
                If Not oRPW.DoNotShowAgain Then
                    Dim hwnd As IntPtr = OLEWindow.GetHwnd(Me.InspectorObj)
                    Dim oH As New Windows.Interop.WindowInteropHelper(oRPW)
                    oH.Owner = hwnd
                    EventHandler.PauseReprocessing = True
                    oRPW.ShowDialog()
                    EventHandler.PauseReprocessing = False
                End If
                oRPW = Nothing
            End If

            oMailItem = Nothing

        End If
    End Sub

    Private Sub frmSendTop_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' A new flag object on every showing, so links added during an earlier showing no longer
        ' trigger recipient warnings.
        Me.moLinksAdded = New frmSendTopLinksAdded
    End Sub

    ''' <summary>
    ''' True from StartDTShow until the form is hidden. It stops Load and ADXBeforeFormShow from
    ''' both arming the timer for one showing.
    ''' </summary>
    Private mbFormShow As Boolean

    Private Sub frmSendTop_ADXAfterFormHide(sender As Object, e As AddinExpress.OL.ADXOlForm.ADXAfterFormHideEventArgs) Handles Me.ADXAfterFormHide
        mbFormShow = False
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists.
    ''' </summary>
    Private Sub KillDTShow()
        If Not (dtShow Is Nothing) Then
            Try
                dtShow.Stop()
            Catch
            End Try
            Try
                dtShow.Dispose()
            Catch
            End Try
            dtShow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Restarts the one-shot load. Any pending timer is discarded first, so repeated calls lead to
    ''' a single tick 200 ms after the last call.
    ''' </summary>
    Public Sub StartDTShow()
        KillDTShow()
        mbFormShow = True
        dtShow = New System.Windows.Forms.Timer()
        dtShow.Interval = 200
        dtShow.Start()
    End Sub

    Private Sub frmSendTop_ADXBeforeFormShow() Handles MyBase.ADXBeforeFormShow
        If Not (mbFormShow) Then StartDTShow()
    End Sub

    ''' <summary>
    ''' The timer is killed first so this runs once per arming. It looks for the case reference in
    ''' this order: RFRACaseCode if set within the last three seconds, the item's CaseReference user
    ''' property, then the named properties X-CaseReference and CaseReference. A reference that is
    ''' found is linked, and the labels and subject are refreshed. When none is found, the current
    ''' case is left as it is.
    ''' </summary>
    Private Sub dtShow_Tick(sender As Object, e As EventArgs) Handles dtShow.Tick
        KillDTShow()
        Dim msg As Object = Nothing

        If Not (Me Is Nothing) AndAlso Not (Me.InspectorObj Is Nothing) Then
            Try
                msg = Me.InspectorObj.CurrentItem
            Catch ex As Exception
            End Try

            If Not (msg Is Nothing) Then
                Dim oUP As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
                Dim sRef As String = String.Empty

                sRef = RFRACaseCode
                If String.IsNullOrEmpty(sRef) Then
                    Try
                        oUP = msg.UserProperties
                    Catch ex As Exception
                    End Try
                    If Not oUP Is Nothing Then
                        Try
                            sRef = BL.OutlookCode.GetOProp(oUP, "CaseReference")
                        Catch
                        End Try
                        Try
                            ' The user properties, the accessor and the item are each released
                            ' once read.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End If

                If String.IsNullOrEmpty(sRef) Then
                    Dim oPA As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing

                    Try
                        oPA = msg.PropertyAccessor
                    Catch ex As Exception
                    End Try

                    If Not oPA Is Nothing Then
                        Try
                            Try
                                sRef = BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            Catch
                            End Try
                            If String.IsNullOrEmpty(sRef) Then
                                Try
                                    sRef = BL.OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                                Catch
                                End Try
                            End If
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                        Catch
                        End Try
                        oPA = Nothing
                    End If
                End If

                If Not String.IsNullOrEmpty(sRef) Then
                    msCaseRef = sRef
                    Try
                        ' msCaseRef is passed ByRef, so a reference the database does not know is
                        ' cleared before SetSubject runs.
                        Me.SetClientNameAndDescription(msCaseRef)
                    Catch
                    End Try
                    Try
                        Me.SetSubject(msg)
                    Catch
                    End Try
                End If
                Try
                    ' msg came from InspectorObj.CurrentItem and is released here once both
                    ' updates have run.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(msg)
                Catch
                End Try
                msg = Nothing
            End If
        End If

    End Sub
End Class
