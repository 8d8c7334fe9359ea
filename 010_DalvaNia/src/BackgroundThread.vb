Imports DalvaNia.BL

''' <summary>What the explorer's Assign buttons collected: the selected mails and report items.</summary>
Public Class EnumListProgressCount
    Public Property colEnumList As List(Of AttachmentObject)
    Public Property colReportItemEnumList As List(Of AttachmentObject)
    Public Property sCurrentAction As String = ""
    Public Property bSentItems As Boolean
    Public Property hWnd As IntPtr
    Public Property nControlTag As Integer
End Class

''' <summary>
''' Files the explorer selection into a case on the dispatcher's thread (AddinModule.ExplorerAssign): the
''' assign dialog and the filing are OutlookCode.DoAssignAttachments. bNoCaseRef tells the caller
''' that the items were filed and it still has to stamp their case reference on the selection.
''' </summary>
Public Class BackgroundThread
    Public Property elpc As EnumListProgressCount
    Public Property oResult As Object
    Public Property bSuccess As Boolean
    Public Property bNoCaseRef As Boolean

    Public Sub DoWork()
        Dim bDeleteMail As Boolean = False
        Dim sAction As String = elpc.sCurrentAction
        bSuccess = OutlookCode.DoAssignAttachments(Nothing, elpc.hWnd, String.Empty, Nothing, elpc.colEnumList, elpc.colReportItemEnumList,
                                                   String.Empty, String.Empty, elpc.bSentItems, False, elpc.nControlTag, sAction, bDeleteMail)
        elpc.sCurrentAction = sAction
        oResult = bDeleteMail
        bNoCaseRef = bSuccess
    End Sub
End Class
