' KHOJWrap: the messages of the tenant API's api/Procedure/ProcedureCall, as KHData and 011 send and read them.
Imports System.Data
Imports System.Data.OleDb
Imports Newtonsoft.Json

''' <summary>The body posted to api/Procedure/ProcedureCall. Parameters holds ParameterHelper.SerializeParameters' text.</summary>
Public Class ProcedureCall
    Public Property Procedure As String
    Public Property Parameters As String
    Public Property RunInTransaction As Boolean
End Class

''' <summary>One OLE DB parameter on the wire, sent and returned.</summary>
Public Class ProcedureParameter
    Public Property Name As String
    Public Property Type As OleDbType
    Public Property Size As Integer
    Public Property Direction As ParameterDirection
    Public Property Value As Object
End Class

''' <summary>The answer of api/Procedure/ProcedureCall; result is Nothing when the procedure did not run.</summary>
Public Class ProcedureReturn2
    Public Property result As ProcedureResult
End Class

''' <summary>What the procedure gave back: its return value, its parameters after the call, and its data.</summary>
Public Class ProcedureResult
    Public Property ReturnValue As Integer
    Public Property Parameters As List(Of ProcedureParameter)
    Public Property Data As DataSet

    Public Function ReturnedDataSet() As DataSet
        Return Data
    End Function

    ''' <summary>Copies the returned values of the output, input/output and return-value parameters onto the caller's parameters, matched by name.</summary>
    Public Sub UpdateParameterList(oParameters() As OleDbParameter)
        If oParameters Is Nothing OrElse Parameters Is Nothing Then Return
        For Each oP As OleDbParameter In oParameters
            If oP Is Nothing OrElse oP.Direction = ParameterDirection.Input Then Continue For
            Dim oRet As ProcedureParameter = Parameters.Find(Function(x) String.Equals(x.Name, oP.ParameterName, StringComparison.OrdinalIgnoreCase))
            If oRet IsNot Nothing Then oP.Value = ParameterHelper.WireToValue(oRet.Value, oP.OleDbType)
        Next
    End Sub
End Class

Public Class ParameterHelper
    ''' <summary>The parameters as JSON text; Nothing gives an empty list. Parameters without a name (KHData blanks repeated names) are not sent.</summary>
    Public Shared Function SerializeParameters(oParameters() As OleDbParameter) As String
        Dim oList As New List(Of ProcedureParameter)
        If oParameters IsNot Nothing Then
            For Each oP As OleDbParameter In oParameters
                If oP Is Nothing OrElse String.IsNullOrEmpty(oP.ParameterName) Then Continue For
                oList.Add(New ProcedureParameter With {.Name = oP.ParameterName, .Type = oP.OleDbType, .Size = oP.Size, .Direction = oP.Direction, .Value = oP.Value})
            Next
        End If
        Return JsonConvert.SerializeObject(oList)
    End Function

    ''' <summary>Reads the API's answer.</summary>
    Public Shared Function ReturnedData(sJson As String) As ProcedureReturn2
        Return JsonConvert.DeserializeObject(Of ProcedureReturn2)(sJson)
    End Function

    ''' <summary>A JSON value back in the .NET type of the parameter's OLE DB type (null gives DBNull).</summary>
    Friend Shared Function WireToValue(oValue As Object, nType As OleDbType) As Object
        If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return DBNull.Value
        Select Case nType
            Case OleDbType.Binary, OleDbType.VarBinary, OleDbType.LongVarBinary
                Return Convert.FromBase64String(CStr(oValue))
            Case OleDbType.Guid
                Return New Guid(CStr(oValue))
            Case OleDbType.Integer
                Return CInt(oValue)
            Case OleDbType.SmallInt
                Return CShort(oValue)
            Case OleDbType.TinyInt, OleDbType.UnsignedTinyInt
                Return CByte(oValue)
            Case OleDbType.BigInt
                Return CLng(oValue)
            Case OleDbType.Boolean
                Return CBool(oValue)
            Case OleDbType.Decimal, OleDbType.Numeric, OleDbType.Currency
                Return CDec(oValue)
            Case OleDbType.Double, OleDbType.Single
                Return CDbl(oValue)
            Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTimeStamp
                Return CDate(oValue)
            Case Else
                Return If(TypeOf oValue Is String, oValue, Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture))
        End Select
    End Function
End Class
