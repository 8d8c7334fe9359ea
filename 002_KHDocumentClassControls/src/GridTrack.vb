' KHDocumentClassControls: GridTrack, the type that 010 IManageHandler.StoreFile declares (it only holds Nothing there; no member is called).
Public Class GridTrack
End Class
