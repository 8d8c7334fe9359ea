' Represents a marital status as a code and description pair, and loads all of them from the
' database through the shared Globals.KHD connection. GetMaritalStatuses runs a stored procedure,
' turns each returned row into an instance, and returns the instances keyed by code. A failure to
' reach or query the database gives an empty dictionary instead of an exception.
Imports System.Data.OleDb

Class MaritalStatus

#Region "Public Properties"

    Private _Code As String = String.Empty
    Private _MaritalStatus As String = String.Empty

    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Public Property MaritalStatus() As String
        Get
            Return _MaritalStatus
        End Get
        Set(ByVal value As String)
            _MaritalStatus = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Shared Function GetMaritalStatuses(ByVal sSelectedStatus As String) As Dictionary(Of String, MaritalStatus)

        Dim instances As New Dictionary(Of String, MaritalStatus)
        Dim oParam As New OleDbParameter("AssciateCode", OleDbType.VarChar, 10)
        oParam.Value = sSelectedStatus
        Dim oParams As OleDbParameter() = {oParam}
        Dim ds As DataSet = Nothing
        Try
            ' When KHD returns Nothing this call throws, the Catch absorbs it, and ds stays
            ' Nothing, so the method returns an empty dictionary.
            ds = Globals.KHD.FillDataSetWithoutTransaction(("[dbo].[ky_NETCONFetchMaritalStatus]"), oParams)
        Catch ex As Exception

        End Try
        If Not ds Is Nothing Then
            If Not ds.Tables Is Nothing AndAlso ds.Tables.Count > 0 AndAlso Not ds.Tables(0).Rows Is Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                'Populate a MaritalStatus object for each row returned and add each one to the list
                For Each oRow As DataRow In ds.Tables(0).Rows
                    Dim instance As New MaritalStatus
                    instance.Code = oRow("Code").ToString.Trim
                    instance.MaritalStatus = oRow("MaritialStatus").ToString.Trim
                    ' Keys are the trimmed codes, so two rows whose codes differ only by
                    ' surrounding spaces make Add throw an ArgumentException, which is not caught
                    ' here.
                    instances.Add(instance.Code, instance)
                Next
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Return instances

    End Function

#End Region

End Class
