Imports System.Drawing
Imports System.Windows.Forms
Imports AddinExpress.OL
Imports AddinExpress.MSO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Component Designer generated code"

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.rtEvlavelExplorer = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbExpAssignAttachments = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbExpAssignAttachments2 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.btnOpenFileFromCase = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbExpCheckforUpdates = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbExpFindInCase = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbExpAbout = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.btnTest = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbExpReprocess = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rtEvlavelCompose = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup2 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbInspSelectCase = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbInspSelectAttachments = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbInspSelectAssociates = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxOlFormsManagerKH = New AddinExpress.OL.ADXOlFormsManager(Me.components)
        Me.olFrmComposeTop = New AddinExpress.OL.ADXOlFormsCollectionItem(Me.components)
        Me.olFrmReadTop = New AddinExpress.OL.ADXOlFormsCollectionItem(Me.components)
        Me.olFrmAppointmentTop = New AddinExpress.OL.ADXOlFormsCollectionItem(Me.components)
        Me.adxOutlookEvents = New AddinExpress.MSO.ADXOutlookAppEvents(Me.components)
        Me.rtEvlavelRead = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup3 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbInspAssignAttachmentsNew = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbInspAssignAttachmentsNew2 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxMailUp = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxMailDown = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rtEvlavelCal = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup4 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbCalAssignToCase = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonCommandForward = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandReply = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandReplyAll = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandForwardEx = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandReplyEx = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandReplyAllEx = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        Me.AdxRibbonCommandDeleteAppt = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
        '
        'rtEvlavelExplorer
        '
        Me.rtEvlavelExplorer.Caption = "Evlavel"
        Me.rtEvlavelExplorer.Controls.Add(Me.AdxRibbonGroup1)
        Me.rtEvlavelExplorer.Id = "adxRibbonTab_4711949b63774ae7ab75362334ca353a"
        Me.rtEvlavelExplorer.IdMso = "TabMail"
        Me.rtEvlavelExplorer.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'AdxRibbonGroup1
        '
        Me.AdxRibbonGroup1.Caption = "Evlavel"
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpAssignAttachments)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpAssignAttachments2)
        Me.AdxRibbonGroup1.Controls.Add(Me.btnOpenFileFromCase)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpCheckforUpdates)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpFindInCase)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpAbout)
        Me.AdxRibbonGroup1.Controls.Add(Me.btnTest)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbExpReprocess)
        Me.AdxRibbonGroup1.Id = "adxRibbonGroup_84d70f92454244d4aa190b203e7f237b"
        Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup1.InsertAfterIdMso = "GroupMailRespond"
        Me.AdxRibbonGroup1.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'rbExpAssignAttachments
        '
        Me.rbExpAssignAttachments.Caption = "Assign to Case"
        Me.rbExpAssignAttachments.Glyph = My.Resources.Resources.EvlavelCircle32
        Me.rbExpAssignAttachments.Id = "adxRibbonButton_6f7c2cb1624b436ab5b2e87beed96e68"
        Me.rbExpAssignAttachments.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpAssignAttachments.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpAssignAttachments.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        Me.rbExpAssignAttachments.Tag = 1
        '
        'rbExpAssignAttachments2
        '
        Me.rbExpAssignAttachments2.Caption = "Assign Attachments"
        Me.rbExpAssignAttachments2.Glyph = My.Resources.Resources.attachment32
        Me.rbExpAssignAttachments2.Id = "adxRibbonButton_bb66ec1d8c1b435e8d3da43c614096e6"
        Me.rbExpAssignAttachments2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpAssignAttachments2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpAssignAttachments2.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        Me.rbExpAssignAttachments2.Tag = 2
        '
        'btnOpenFileFromCase
        '
        Me.btnOpenFileFromCase.Caption = "Open Document"
        Me.btnOpenFileFromCase.Glyph = My.Resources.Resources.Open32
        Me.btnOpenFileFromCase.Id = "adxRibbonButton_4dafeb44961b41948bc4cf326997299c"
        Me.btnOpenFileFromCase.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnOpenFileFromCase.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.btnOpenFileFromCase.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'rbExpCheckforUpdates
        '
        Me.rbExpCheckforUpdates.Caption = "Check for updates"
        Me.rbExpCheckforUpdates.Id = "adxRibbonButton_7527a8e4a02344b4ac69b3b858efe5df"
        Me.rbExpCheckforUpdates.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpCheckforUpdates.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpCheckforUpdates.Visible = False
        '
        'rbExpFindInCase
        '
        Me.rbExpFindInCase.Caption = "Find in Case"
        Me.rbExpFindInCase.Glyph = My.Resources.Resources.DocPreview
        Me.rbExpFindInCase.Id = "adxRibbonButton_5e9b6aecdc344e008782682d3785cd63"
        Me.rbExpFindInCase.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpFindInCase.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpFindInCase.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'rbExpAbout
        '
        Me.rbExpAbout.Caption = "Settings"
        Me.rbExpAbout.Glyph = My.Resources.Resources.QuestionMark32
        Me.rbExpAbout.Id = "adxRibbonButton_3c866756d6c44064bf3a176570b7cf3b"
        Me.rbExpAbout.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpAbout.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpAbout.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'btnTest
        '
        Me.btnTest.Caption = "Test Button"
        Me.btnTest.Id = "adxRibbonButton_d708fd6327d64dbc894a1f0ef92bbacd"
        Me.btnTest.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnTest.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.btnTest.Visible = False
        '
        'rbExpReprocess
        '
        Me.rbExpReprocess.Caption = "Reprocess"
        Me.rbExpReprocess.Glyph = My.Resources.Resources.UpdateFolder
        Me.rbExpReprocess.Id = "adxRibbonButton_2f0a4742d206469f9469482e8ebf38d2"
        Me.rbExpReprocess.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbExpReprocess.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        Me.rbExpReprocess.ScreenTip = "Check the Evlavel properties on your Inbox and Sent Items"
        Me.rbExpReprocess.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'rtEvlavelCompose
        '
        Me.rtEvlavelCompose.Caption = "Evlavel"
        Me.rtEvlavelCompose.Controls.Add(Me.AdxRibbonGroup2)
        Me.rtEvlavelCompose.Id = "adxRibbonTab_bf474e9eed6a416f8458e12e5c58e24b"
        Me.rtEvlavelCompose.IdMso = "TabNewMailMessage"
        Me.rtEvlavelCompose.InsertBeforeIdMso = "GroupNewMailMessageClipboard"
        Me.rtEvlavelCompose.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        '
        'AdxRibbonGroup2
        '
        Me.AdxRibbonGroup2.Caption = "Evlavel"
        Me.AdxRibbonGroup2.Controls.Add(Me.rbInspSelectCase)
        Me.AdxRibbonGroup2.Controls.Add(Me.rbInspSelectAttachments)
        Me.AdxRibbonGroup2.Controls.Add(Me.rbInspSelectAssociates)
        Me.AdxRibbonGroup2.Id = "adxRibbonGroup_e15f7fba3af844fcb365cf75743470e6"
        Me.AdxRibbonGroup2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        '
        'rbInspSelectCase
        '
        Me.rbInspSelectCase.Caption = "Select from Case"
        Me.rbInspSelectCase.Glyph = My.Resources.Resources.EvlavelCircle32
        Me.rbInspSelectCase.Id = "adxRibbonButton_075e6cb732914bc18c1128bc46792c76"
        Me.rbInspSelectCase.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbInspSelectCase.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        Me.rbInspSelectCase.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'rbInspSelectAttachments
        '
        Me.rbInspSelectAttachments.Caption = "Select Attachments"
        Me.rbInspSelectAttachments.Glyph = My.Resources.Resources.attachment32
        Me.rbInspSelectAttachments.Id = "adxRibbonButton_2e69eda20403470eb744bed2dd36235c"
        Me.rbInspSelectAttachments.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbInspSelectAttachments.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        Me.rbInspSelectAttachments.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'rbInspSelectAssociates
        '
        Me.rbInspSelectAssociates.Caption = "Select Associates"
        Me.rbInspSelectAssociates.Glyph = My.Resources.Resources.Contacts40
        Me.rbInspSelectAssociates.Id = "adxRibbonButton_672399db844f4f6a82998a448819acd3"
        Me.rbInspSelectAssociates.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbInspSelectAssociates.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailCompose
        Me.rbInspSelectAssociates.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'AdxOlFormsManagerKH
        '
        Me.AdxOlFormsManagerKH.Items.Add(Me.olFrmComposeTop)
        Me.AdxOlFormsManagerKH.Items.Add(Me.olFrmReadTop)
        Me.AdxOlFormsManagerKH.Items.Add(Me.olFrmAppointmentTop)
        Me.AdxOlFormsManagerKH.SetOwner(Me)
        '
        'olFrmComposeTop
        '
        Me.olFrmComposeTop.Cached = AddinExpress.OL.ADXOlCachingStrategy.acsUseCacheOneFormForAllItemsExceptNotes
        Me.olFrmComposeTop.FormClassName = "DalvaNia.frmSendTop"
        Me.olFrmComposeTop.InspectorItemTypes = AddinExpress.OL.ADXOlInspectorItemTypes.olMailItem
        Me.olFrmComposeTop.InspectorLayout = AddinExpress.OL.ADXOlInspectorLayout.olTopRegion
        Me.olFrmComposeTop.InspectorMode = AddinExpress.OL.ADXOlInspectorMode.olCompose
        Me.olFrmComposeTop.IsHiddenStateAllowed = False
        Me.olFrmComposeTop.IsMinimizedStateAllowed = False
        Me.olFrmComposeTop.RegionBorder = AddinExpress.OL.ADXRegionBorderStyle.rbsNone
        Me.olFrmComposeTop.Splitter = AddinExpress.OL.ADXOlSplitterBehavior.olSplitterNoStaticPanes
        '
        'olFrmReadTop
        '
        Me.olFrmReadTop.Cached = AddinExpress.OL.ADXOlCachingStrategy.acsUseCacheOneFormForAllItemsExceptNotes
        Me.olFrmReadTop.FormClassName = "DalvaNia.frmReadTop"
        Me.olFrmReadTop.InspectorItemTypes = CType((AddinExpress.OL.ADXOlInspectorItemTypes.olMailItem Or AddinExpress.OL.ADXOlInspectorItemTypes.olMeetingItem), AddinExpress.OL.ADXOlInspectorItemTypes)
        Me.olFrmReadTop.InspectorLayout = AddinExpress.OL.ADXOlInspectorLayout.olTopRegion
        Me.olFrmReadTop.InspectorMode = AddinExpress.OL.ADXOlInspectorMode.olRead
        Me.olFrmReadTop.IsHiddenStateAllowed = False
        Me.olFrmReadTop.IsMinimizedStateAllowed = False
        Me.olFrmReadTop.RegionBorder = AddinExpress.OL.ADXRegionBorderStyle.rbsNone
        Me.olFrmReadTop.Splitter = AddinExpress.OL.ADXOlSplitterBehavior.olSplitterNoStaticPanes
        '
        'olFrmAppointmentTop
        '
        Me.olFrmAppointmentTop.Cached = AddinExpress.OL.ADXOlCachingStrategy.acsUseCacheOneFormForAllItemsExceptNotes
        Me.olFrmAppointmentTop.FormClassName = "DalvaNia.frmAppointmentTop"
        Me.olFrmAppointmentTop.InspectorItemTypes = AddinExpress.OL.ADXOlInspectorItemTypes.olAppointmentItem
        Me.olFrmAppointmentTop.InspectorLayout = AddinExpress.OL.ADXOlInspectorLayout.olTopRegion
        '
        'rtEvlavelRead
        '
        Me.rtEvlavelRead.Caption = "Evlavel"
        Me.rtEvlavelRead.Controls.Add(Me.AdxRibbonGroup3)
        Me.rtEvlavelRead.Id = "adxRibbonTab_f81b58bc76234f4ba6560a5a08e82f31"
        Me.rtEvlavelRead.IdMso = "TabReadMessage"
        Me.rtEvlavelRead.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'AdxRibbonGroup3
        '
        Me.AdxRibbonGroup3.Caption = "Evlavel"
        Me.AdxRibbonGroup3.Controls.Add(Me.rbInspAssignAttachmentsNew)
        Me.AdxRibbonGroup3.Controls.Add(Me.rbInspAssignAttachmentsNew2)
        Me.AdxRibbonGroup3.Controls.Add(Me.AdxMailUp)
        Me.AdxRibbonGroup3.Controls.Add(Me.AdxMailDown)
        Me.AdxRibbonGroup3.Id = "adxRibbonGroup_70ad6f2f1049416880b908e28dd5a354"
        Me.AdxRibbonGroup3.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup3.InsertAfterIdMso = "GroupZoom"
        Me.AdxRibbonGroup3.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'rbInspAssignAttachmentsNew
        '
        Me.rbInspAssignAttachmentsNew.Caption = "Assign to Case"
        Me.rbInspAssignAttachmentsNew.Glyph = My.Resources.Resources.EvlavelCircle32
        Me.rbInspAssignAttachmentsNew.Id = "adxRibbonButton_dced9a0656b14e5089ea47b54415f992"
        Me.rbInspAssignAttachmentsNew.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbInspAssignAttachmentsNew.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        Me.rbInspAssignAttachmentsNew.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        Me.rbInspAssignAttachmentsNew.Tag = 3
        '
        'rbInspAssignAttachmentsNew2
        '
        Me.rbInspAssignAttachmentsNew2.Caption = "Assign Attachments"
        Me.rbInspAssignAttachmentsNew2.Glyph = My.Resources.Resources.attachment32
        Me.rbInspAssignAttachmentsNew2.Id = "adxRibbonButton_01f4005a75bc420ca36516b1eddd62d7"
        Me.rbInspAssignAttachmentsNew2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbInspAssignAttachmentsNew2.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        Me.rbInspAssignAttachmentsNew2.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        Me.rbInspAssignAttachmentsNew2.Tag = 4
        '
        'AdxMailUp
        '
        Me.AdxMailUp.Caption = "Up"
        Me.AdxMailUp.Glyph = My.Resources.Resources.MenuItemSortUp
        Me.AdxMailUp.Id = "adxRibbonButton_e6c4b62f5bbc436db1aa32ad56213126"
        Me.AdxMailUp.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxMailUp.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'AdxMailDown
        '
        Me.AdxMailDown.Caption = "Down"
        Me.AdxMailDown.Glyph = My.Resources.Resources.MenuItemSortDown
        Me.AdxMailDown.Id = "adxRibbonButton_a6a5328a88924dd5a48c2507e329dd2d"
        Me.AdxMailDown.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxMailDown.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'rtEvlavelCal
        '
        Me.rtEvlavelCal.Caption = "Evlavel"
        Me.rtEvlavelCal.Controls.Add(Me.AdxRibbonGroup4)
        Me.rtEvlavelCal.Id = "adxRibbonTab_f81b58bc76234f4ba6560a5a08e82f31"
        Me.rtEvlavelCal.IdMso = "TabAppointment"
        Me.rtEvlavelCal.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookAppointment
        '
        'AdxRibbonGroup4
        '
        Me.AdxRibbonGroup4.Caption = "Evlavel"
        Me.AdxRibbonGroup4.Controls.Add(Me.rbCalAssignToCase)
        Me.AdxRibbonGroup4.Id = "adxRibbonGroup_34cfd999e68c4316945e088609207f5e"
        Me.AdxRibbonGroup4.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup4.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookAppointment
        '
        'rbCalAssignToCase
        '
        Me.rbCalAssignToCase.Caption = "Assign to Case"
        Me.rbCalAssignToCase.Glyph = My.Resources.Resources.EvlavelCircle32
        Me.rbCalAssignToCase.Id = "adxRibbonButton_1440826d3e164ffd8de7a2523b19f788"
        Me.rbCalAssignToCase.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbCalAssignToCase.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookAppointment
        Me.rbCalAssignToCase.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonXControlSizeLarge
        '
        'AdxRibbonCommandForward
        '
        Me.AdxRibbonCommandForward.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandForward.IdMso = "Forward"
        Me.AdxRibbonCommandForward.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'AdxRibbonCommandReply
        '
        Me.AdxRibbonCommandReply.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandReply.IdMso = "Reply"
        Me.AdxRibbonCommandReply.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'AdxRibbonCommandReplyAll
        '
        Me.AdxRibbonCommandReplyAll.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandReplyAll.IdMso = "ReplyAll"
        Me.AdxRibbonCommandReplyAll.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookMailRead
        '
        'AdxRibbonCommandForwardEx
        '
        Me.AdxRibbonCommandForwardEx.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandForwardEx.IdMso = "Forward"
        Me.AdxRibbonCommandForwardEx.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'AdxRibbonCommandReplyEx
        '
        Me.AdxRibbonCommandReplyEx.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandReplyEx.IdMso = "Reply"
        Me.AdxRibbonCommandReplyEx.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'AdxRibbonCommandReplyAllEx
        '
        Me.AdxRibbonCommandReplyAllEx.Id = "adxRibbonCommand_68a01eaaec694eaaaa1a328e61129ed2"
        Me.AdxRibbonCommandReplyAllEx.IdMso = "ReplyAll"
        Me.AdxRibbonCommandReplyAllEx.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookExplorer
        '
        'AdxRibbonCommandDeleteAppt
        '
        Me.AdxRibbonCommandDeleteAppt.Id = "adxRibbonCommand_7c9d0f01b5ba4a378f003ac007870ed2"
        Me.AdxRibbonCommandDeleteAppt.IdMso = "Delete"
        Me.AdxRibbonCommandDeleteAppt.Ribbons = AddinExpress.MSO.ADXRibbons.msrOutlookAppointment
        '
        'AddinModule
        '
        Me.AddinName = "DalvaNia"
        Me.RegisterForAllUsers = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook

    End Sub
#End Region

    ''' <summary>
    ''' Copies the case reference of a received mail into frmSendTop.RFRACaseCode so a reply or
    ''' forward keeps it. It only ever assigns, so when no reference is found any earlier value
    ''' stays.
    ''' </summary>
    Friend Shared Sub FRHandler(ByVal oFrom As Outlook.MailItem)

        ' Starts as Nothing so that, when reading UserProperties throws, the block below is
        ' skipped and strCRef stays empty.
        Dim oProps As Outlook.UserProperties = Nothing
        Dim strCRef As String = String.Empty
        Try
            ' Every Outlook access here swallows its exception. A failed read leaves the value
            ' empty and the handler carries on with whatever it has.
            oProps = oFrom.UserProperties
        Catch
        End Try

        If Not oProps Is Nothing Then
            Try
                ' The CaseReference user property is the reference used when the mail counts as a
                ' communication rather than an existing case item.
                strCRef = BL.OutlookCode.GetOProp(oProps, "CaseReference")

            Catch
            End Try

            Try
                ' Released as soon as the read is done so the handler does not keep holding the
                ' COM object.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oProps)
            Catch
            End Try

            oProps = Nothing
        End If

        ' Held as a late-bound Object and passed straight to GetStringProperty, so only that
        ' helper touches its members.
        Dim oPAcc As Object = Nothing
        Try
            oPAcc = oFrom.PropertyAccessor
        Catch ex As System.Exception
        End Try

        ' When the PropertyAccessor cannot be read, both values stay empty, so no X-CaseReference
        ' is available and only strCRef can still be assigned at the end.
        Dim strSiteGuid As String = String.Empty
        Dim strXCRef As String = String.Empty

        If Not oPAcc Is Nothing Then

            Try
                ' Reads an internet header through the PS_INTERNET_HEADERS named-property
                ' namespace {00020386-0000-0000-C000-000000000046}.
                strSiteGuid = BL.OutlookCode.GetStringProperty(oPAcc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")

            Catch
            End Try

            ' The X- prefixed header name is tried first and the plain name only when it gives
            ' nothing. The case reference below follows the same order.
            If String.IsNullOrEmpty(strSiteGuid) Then
                Try
                    strSiteGuid = BL.OutlookCode.GetStringProperty(oPAcc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                Catch
                End Try
            End If

            ' A mail with a CaseReference user property but no site GUID header is treated as
            ' coming from this site, so the X-CaseReference branch below decides.
            If String.IsNullOrEmpty(strSiteGuid) AndAlso Not String.IsNullOrEmpty(strCRef) Then
                ' Example: a mail with CaseReference "ABC" and no site header gets this site's
                ' GUID here; if it also has no X-CaseReference header, the communication branch
                ' below assigns "ABC".
                strSiteGuid = BL.OutlookCode.SiteGuid
            End If

            Try
                ' The header reference is preferred over the user property whenever the site GUID
                ' matches this site.
                strXCRef = BL.OutlookCode.GetStringProperty(oPAcc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
            Catch
            End Try

            If String.IsNullOrEmpty(strXCRef) Then
                Try
                    strXCRef = BL.OutlookCode.GetStringProperty(oPAcc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                Catch
                End Try
            End If

            Try
                ' Released only after all four header reads, because each of them goes through the
                ' same accessor.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAcc)
            Catch
            End Try

            oPAcc = Nothing
        End If

        ' Decision summary: this site with a header reference means it is used only if
        ' HasExistingCasesItemOnly passes; this site without a header reference, or any other
        ' site, means the user property reference is used when it is set.
        If strSiteGuid = BL.OutlookCode.SiteGuid Then

            ' A header reference here makes strCRef irrelevant for this branch, whatever its
            ' value.
            If Not String.IsNullOrEmpty(strXCRef) Then
                'OK they have an existing case on our system

                'Expensive check if they have more than one item attached...
                If BL.OutlookCode.HasExistingCasesItemOnly(oFrom) Then
                    ' When this check fails, neither reference is used, even if strCRef is set.
                    frmSendTop.RFRACaseCode = strXCRef
                End If
            Else
                'If they don't have an attachment on our system its a communication
                If Not String.IsNullOrEmpty(strCRef) Then
                    'They have an attached Communiction

                    frmSendTop.RFRACaseCode = strCRef
                End If
            End If
        Else
            ' Any other site GUID, including none at all, falls back to the user property
            ' reference alone.
            If Not String.IsNullOrEmpty(strCRef) Then
                'If its from an external server that doesn't have our information we really just have to assume its a Communication
                frmSendTop.RFRACaseCode = strCRef
            End If
        End If

    End Sub

End Class
