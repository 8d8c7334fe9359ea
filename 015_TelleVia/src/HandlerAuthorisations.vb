' Decides, per named control group, whether the current handler may use it, and exposes the
' answers as Boolean and Visibility properties for XAML binding. Every answer goes through
' CanDoThis, which caches it in a dictionary the first time a group is asked about. As a result,
' the database is queried at most once per group for each instance. The handler code is captured
' once, in the constructor.
Imports System.Windows
Imports KHSkins

Friend Class HandlerAuthorisations

    Private moAuthorisations As Dictionary(Of String, Boolean), msCurrentHandler As String = String.Empty

    ''' <summary>
    ''' When KHSkin.IsSupervisor is 0, every group is allowed with no database call. Otherwise a
    ''' non-zero result from "HandlerIsAuthorisedToControlGroup" means allowed. Denials are cached
    ''' too, so later database changes are not seen by this instance.
    ''' </summary>
    Private Function CanDoThis(ByVal sThis As String) As Boolean
        Dim bRet As Boolean = False
        If moAuthorisations.ContainsKey(sThis) Then
            bRet = moAuthorisations.Item(sThis)
        Else
            If KHSkin.IsSupervisor = 0 Then
                bRet = True
            Else
                bRet = DBCode.ExecuteScalar("HandlerIsAuthorisedToControlGroup", {msCurrentHandler, sThis}) <> 0
            End If
            moAuthorisations.Add(sThis, bRet)
        End If
        Return bRet
    End Function

    Public ReadOnly Property CanMaintainClientAndCaseDetails As Boolean
        Get
            Return CanDoThis("Maintain Client and Case details")
        End Get
    End Property

    Public ReadOnly Property ShowMaintainClientAndCaseDetails As Visibility
        Get
            If CanDoThis("Maintain Client and Case details") Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property CanOpenPrecedents As Boolean
        Get
            ' And, unlike AndAlso, evaluates both sides, so both groups are looked up and cached
            ' even when the first is denied; both must be allowed.
            Return CanDoThis("Action Flow Setup") And CanDoThis("Precedents")
        End Get
    End Property

    Public ReadOnly Property ShowOpenPrecedents As Visibility
        Get
            If CanDoThis("Action Flow Setup") And CanDoThis("Precedents") Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property CanDocumentAssists As Boolean
        Get
            Return CanDoThis("Document Assists")
        End Get
    End Property

    Public ReadOnly Property ShowDocumentAssists As Visibility
        Get
            If CanDoThis("Document Assists") Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property TrueIsTrue() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        moAuthorisations = New Dictionary(Of String, Boolean)
        ' Every database check made by this instance uses this handler code.
        msCurrentHandler = ComponentLogon.LogonHandler.sHandler
    End Sub
End Class
