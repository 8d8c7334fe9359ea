Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DalvaNia.BL

Partial Public Class frmReadTop

    ''' <summary>
    ''' Each property name below is appended to this root to build the named-property path that
    ''' PropertyAccessor reads.
    ''' </summary>
    Private Const sPropRoot As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/"

    ''' <summary>
    ''' The load that DoLoad schedules: reads the open item's case reference and track reference
    ''' (X- name first, then the plain one) and fills the panel from them.
    ''' </summary>
    Private Sub dtLoadTimer_Tick(sender As Object, e As EventArgs) Handles dtLoadTimer.Tick
        ' The timer is stopped first, so each scheduled load runs only once.
        KillLoadTimer()
        moInspector = TryCast(Me.InspectorObj, Outlook.InspectorEvents_10_Event)
        Dim oItem As Object = Nothing
        Try
            ' If CurrentItem cannot be read, oItem stays Nothing and the panel is left unchanged.
            oItem = CType(Me.InspectorObj, Outlook.Inspector).CurrentItem
        Catch
        End Try
        If oItem Is Nothing Then Exit Sub

        Dim sCaseRef As String = String.Empty
        Dim nTrackReference As Integer = 0
        Dim oMAPI As Outlook.PropertyAccessor = Nothing
        Try
            oMAPI = oItem.PropertyAccessor
            sCaseRef = OutlookCode.GetStringProperty(oMAPI, sPropRoot & "X-CaseReference}")
            If String.IsNullOrEmpty(sCaseRef) Then sCaseRef = OutlookCode.GetStringProperty(oMAPI, sPropRoot & "CaseReference}")
            Dim sTrackReference As String = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oMAPI, sPropRoot & "X-TrackReference}"))
            If String.IsNullOrEmpty(sTrackReference) Then sTrackReference = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oMAPI, sPropRoot & "TrackReference}"))
            ' A value that is not a number leaves 0; for example, "12a" gives 0.
            Integer.TryParse(sTrackReference, nTrackReference)
            ' If any earlier read throws, the subject is not updated, and whatever was read before
            ' the failure is still used below.
            msLastCheckedSubject = CStr(oItem.Subject)
        Catch
        Finally
            oMAPI = Nothing
        End Try

        ' The flag is True when either reference was found; for example, an empty case reference
        ' with track 57 gives True.
        SetClientNameAndDescription(sCaseRef, nTrackReference, Not String.IsNullOrEmpty(sCaseRef) OrElse nTrackReference <> 0, String.Empty)
    End Sub
End Class
