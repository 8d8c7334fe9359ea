' TelleVia's own IDialog (missing from the part): what DialogControl calls on the window that hosts it.
''' <summary>
''' The window a DialogControl sits in: DialogControl calls these on load, on its close/cancel
''' buttons and when it saves the window's geometry.
''' </summary>
Friend Interface IDialog
    Sub AfterLoad()
    Property Cancelled As Boolean
    Sub HandleAccepted()
    Sub HandleCancel()
    Sub KillMyTimers(bClearPreview As Boolean)
    Sub SaveWindowState()
End Interface
