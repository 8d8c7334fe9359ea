' IxdeNia's component designer part of AddinModule (missing from the sources): creates the ribbon, backstage, command, shortcut and host-event components the module declares and joins them to their handlers.
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim rWord As AddinExpress.MSO.ADXRibbons = AddinExpress.MSO.ADXRibbons.msrWordDocument
        Dim rExcelPP As AddinExpress.MSO.ADXRibbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook Or AddinExpress.MSO.ADXRibbons.msrPowerPointPresentation
        Dim rAll As AddinExpress.MSO.ADXRibbons = rWord Or rExcelPP

        Me.KHWordRibbon = New AddinExpress.MSO.ADXRibbonTab(Me.components) With {.Id = "KHWordRibbon", .Caption = "Evlavel", .Ribbons = rWord}
        Me.rgCaseWord = New AddinExpress.MSO.ADXRibbonGroup(Me.components) With {.Id = "rgCaseWord", .Caption = "Case", .Ribbons = rWord}
        Me.btnWordSave = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordSave", .Caption = "Save", .Ribbons = rWord}
        Me.btnWordSaveToCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordSaveToCase", .Caption = "Save To Case", .Ribbons = rWord}
        Me.btnWordSaveAsPDF = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordSaveAsPDF", .Caption = "Save As PDF", .Ribbons = rWord}
        Me.btnWordOpenFromCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordOpenFromCase", .Caption = "Open From Case", .Ribbons = rWord}
        Me.btnWordFindInCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordFindInCase", .Caption = "Find In Case", .Ribbons = rWord}
        Me.mnuWordInsert = New AddinExpress.MSO.ADXRibbonSplitButton(Me.components) With {.Id = "mnuWordInsert", .Caption = "Insert", .Ribbons = rWord}
        Me.mnuInsertMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components) With {.Id = "mnuInsertMenu", .Ribbons = rWord}
        Me.btnWordInsertTrackRef = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordInsertTrackRef", .Caption = "Track Reference", .Ribbons = rWord}
        Me.btnWordInsertTrackRefAndVersion = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordInsertTrackRefAndVersion", .Caption = "Track Reference And Version", .Ribbons = rWord}
        Me.btnWordUpdateDocFields = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordUpdateDocFields", .Caption = "Update Document Fields", .Ribbons = rWord}
        Me.btnWordDocInfo = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordDocInfo", .Caption = "Document Info", .Ribbons = rWord}
        Me.btnWordUpdateTags = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordUpdateTags", .Caption = "Update Tags", .Ribbons = rWord}
        Me.btnWordAbout = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnWordAbout", .Caption = "About", .Ribbons = rWord}
        Me.mnuInsertMenu.Controls.AddRange({Me.btnWordInsertTrackRef, Me.btnWordInsertTrackRefAndVersion, Me.btnWordUpdateDocFields})
        Me.mnuWordInsert.Controls.Add(Me.mnuInsertMenu)
        Me.rgCaseWord.Controls.AddRange({Me.btnWordSave, Me.btnWordSaveToCase, Me.btnWordSaveAsPDF, Me.btnWordOpenFromCase, Me.btnWordFindInCase, Me.mnuWordInsert, Me.btnWordDocInfo, Me.btnWordUpdateTags, Me.btnWordAbout})
        Me.KHWordRibbon.Controls.Add(Me.rgCaseWord)

        Me.KHExcelPowerpointRibbon = New AddinExpress.MSO.ADXRibbonTab(Me.components) With {.Id = "KHExcelPowerpointRibbon", .Caption = "Evlavel", .Ribbons = rExcelPP}
        Me.rgCaseExcel = New AddinExpress.MSO.ADXRibbonGroup(Me.components) With {.Id = "rgCaseExcel", .Caption = "Case", .Ribbons = rExcelPP}
        Me.btnExcelPowerpointSave = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelPowerpointSave", .Caption = "Save", .Ribbons = rExcelPP}
        Me.btnExcelSaveToCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelSaveToCase", .Caption = "Save To Case", .Ribbons = rExcelPP}
        Me.btnExcelSaveAsPDF = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelSaveAsPDF", .Caption = "Save As PDF", .Ribbons = rExcelPP}
        Me.btnExcelOpenFromCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelOpenFromCase", .Caption = "Open From Case", .Ribbons = rExcelPP}
        Me.btnExcelFindInCase = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelFindInCase", .Caption = "Find In Case", .Ribbons = rExcelPP}
        Me.btnExcelAbout = New AddinExpress.MSO.ADXRibbonButton(Me.components) With {.Id = "btnExcelAbout", .Caption = "About", .Ribbons = rExcelPP}
        Me.rgCaseExcel.Controls.AddRange({Me.btnExcelPowerpointSave, Me.btnExcelSaveToCase, Me.btnExcelSaveAsPDF, Me.btnExcelOpenFromCase, Me.btnExcelFindInCase, Me.btnExcelAbout})
        Me.KHExcelPowerpointRibbon.Controls.Add(Me.rgCaseExcel)

        Me.AdxBackstageView1 = New AddinExpress.MSO.ADXBackstageView(Me.components) With {.Id = "AdxBackstageView1", .Ribbons = rAll}
        Me.btnOpenFromCase = New AddinExpress.MSO.ADXBackstageFastCommandButton(Me.components) With {.Id = "btnOpenFromCase", .Caption = "Open From Case", .Ribbons = rAll}
        Me.AdxBackstageView1.Controls.Add(Me.btnOpenFromCase)
        Me.AdxRibbonCommandFileSafe = New AddinExpress.MSO.ADXRibbonCommand(Me.components) With {.Id = "AdxRibbonCommandFileSafe", .IdMso = "FileSave", .Ribbons = rAll}
        Me.AdxKeyboardShortcut1 = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components) With {.Id = "AdxKeyboardShortcut1", .ShortcutText = "F12"}
        Me.AdxWordAppEvents1 = New AddinExpress.MSO.ADXWordAppEvents(Me.components)
        Me.AdxExcelAppEvents1 = New AddinExpress.MSO.ADXExcelAppEvents(Me.components)
        Me.AdxPowerPointAppEvents1 = New AddinExpress.MSO.ADXPowerPointAppEvents(Me.components)

        ' Handlers: Save and Save As PDF cover every host, so the Excel/PowerPoint buttons share them.
        AddHandler Me.btnWordSave.OnClick, AddressOf btnWordSave_OnClick
        AddHandler Me.btnExcelPowerpointSave.OnClick, AddressOf btnWordSave_OnClick
        AddHandler Me.btnWordSaveToCase.OnClick, AddressOf btnWordSaveToCase_OnClick
        AddHandler Me.btnExcelSaveToCase.OnClick, AddressOf btnExcelSaveToCase_OnClick
        AddHandler Me.btnWordSaveAsPDF.OnClick, AddressOf btnWordSaveAsPDF_OnClick
        AddHandler Me.btnExcelSaveAsPDF.OnClick, AddressOf btnWordSaveAsPDF_OnClick
        AddHandler Me.btnWordOpenFromCase.OnClick, AddressOf btnWordOpenFromCase_OnClick
        AddHandler Me.btnExcelOpenFromCase.OnClick, AddressOf btnExcelOpenFromCase_OnClick
        AddHandler Me.btnWordFindInCase.OnClick, AddressOf btnWordFindInCase_OnClick
        AddHandler Me.btnExcelFindInCase.OnClick, AddressOf btnExcelFindInCase_OnClick
        AddHandler Me.btnWordInsertTrackRef.OnClick, AddressOf btnWordInsertTrackRef_OnClick
        AddHandler Me.btnWordInsertTrackRefAndVersion.OnClick, AddressOf btnWordInsertTrackRefAndVersion_OnClick
        AddHandler Me.btnWordUpdateDocFields.OnClick, AddressOf btnWordUpdateDocFields_OnClick
        AddHandler Me.btnWordDocInfo.OnClick, AddressOf btnWordDocInfo_OnClick
        AddHandler Me.btnWordUpdateTags.OnClick, AddressOf btnWordUpdateTags_OnClick
        AddHandler Me.btnWordAbout.OnClick, AddressOf btnWordAbout_OnClick
        AddHandler Me.btnExcelAbout.OnClick, AddressOf btnExcelAbout_OnClick
        AddHandler Me.btnOpenFromCase.OnClick, AddressOf AdxBackstageFastCommandButton1_OnClick
        AddHandler Me.AdxRibbonCommandFileSafe.OnAction, AddressOf AdxRibbonCommandFileSafe_OnAction
        AddHandler Me.AdxKeyboardShortcut1.Action, AddressOf AdxKeyboardShortcut1_Action
        AddHandler Me.AdxWordAppEvents1.DocumentOpen, AddressOf AdxWordAppEvents1_DocumentOpen
        AddHandler Me.AdxWordAppEvents1.DocumentBeforeClose, AddressOf AdxWordAppEvents1_DocumentBeforeClose
        AddHandler Me.AdxExcelAppEvents1.WorkbookOpen, AddressOf AdxExcelAppEvents1_WorkbookOpen
        AddHandler Me.AdxExcelAppEvents1.WorkbookBeforeClose, AddressOf AdxExcelAppEvents1_WorkbookBeforeClose
        AddHandler Me.AdxPowerPointAppEvents1.PresentationOpen, AddressOf AdxPowerPointAppEvents1_PresentationOpen
        AddHandler Me.AdxPowerPointAppEvents1.PresentationBeforeClose, AddressOf AdxPowerPointAppEvents1_PresentationBeforeClose

        Me.AddinName = "IxdeNia"
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaWord Or AddinExpress.MSO.ADXOfficeHostApp.ohaExcel Or AddinExpress.MSO.ADXOfficeHostApp.ohaPowerPoint
    End Sub

End Class
