' Runs stored SQL statements through the shared data object TellaNo.moData and returns data sets,
' affected-row counts or a scalar integer. Before each call, OpenDBConnection creates or replaces
' that object. The four public methods then look up the statement text by ID with
' ResCode.GetSQLStatement, turn the string arguments into positional OleDb parameters and pass
' both to the matching moData method. Failures come back as return values rather than exceptions:
' Nothing for data sets and 0 or -1 for integers. msLastError holds the message of the latest
' ExecuteNonQuery exception.
Imports System.Security.Cryptography
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.Win32

Class DBCode
    Friend Shared mnLastErrorCode As Integer
    Friend Shared msLastError As String

    ''' <summary>
    ''' Returns True only when moData exists and reports UsableConnection after this call. A missing
    ''' instance is created, and an instance whose connection is not open is discarded and rebuilt,
    ''' both under sApplicationName. Construction errors are swallowed, so the caller sees only the
    ''' False result.
    ''' </summary>
    Friend Shared Function OpenDBConnection(sApplicationName As String) As Boolean
        'don't wrap entire method in try/catch in case of program error
        Try
            If TellaNo.moData Is Nothing Then
                TellaNo.moData = New GalvoNix.KHData(True, False, False, 60, Nothing)
                TellaNo.moData.ApplicationName(sApplicationName)

            End If
            If TellaNo.moData.ConnectionIsOpen = False Then
                ' This also runs right after the block above when the new instance does not report
                ' an open connection, so the object can be built twice in one call.
                TellaNo.moData = New GalvoNix.KHData(True, False, False, 60, Nothing)
                TellaNo.moData.ApplicationName(sApplicationName)
            End If
        Catch ex As Exception
            'do nothing - cannot throw an error here because did not call OpenDBConnection within try/catch
        End Try
        If TellaNo.moData Is Nothing Then
            Return False
        Else
            If TellaNo.moData.UsableConnection = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing when no connection can be had or on any exception, so callers must test for
    ''' Nothing before reading tables.
    ''' </summary>
    Public Shared Function FillDataSet(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Dim i As Integer
            Dim opParams() As OleDb.OleDbParameter
            If OpenDBConnection("TelleVia") = False Then Return Nothing
            If TellaNo.moData Is Nothing Then Return Nothing
            If TellaNo.moData.ConnectionIsOpen = False Then Return Nothing
            opParams = Nothing
            Dim dsTemp As DataSet
            i = sValues.Length
            If i > 0 Then
                ReDim opParams(0 To i - 1)
                ' The upper bound i - 1 is evaluated once, before the loop resets i, so with three
                ' values the loop runs from 0 to 2.
                For i = 0 To i - 1
                    opParams(i) = New OleDb.OleDbParameter
                    ' OleDb binds parameters by position, so they stay unnamed and sValues must
                    ' follow the order of the placeholders in the statement. Every value is passed
                    ' as a string.
                    opParams(i).ParameterName = ""
                    opParams(i).Value = sValues(i)
                Next
            End If
            ' With no arguments, opParams is still Nothing, so the overload without a parameter
            ' array is used.
            If sValues.Length = 0 Then
                dsTemp = TellaNo.moData.FillDataSet(ResCode.GetSQLStatement(sSQLID), False)
            Else
                dsTemp = TellaNo.moData.FillDataSet(ResCode.GetSQLStatement(sSQLID), opParams, False)
            End If
            Return dsTemp

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same flow as FillDataSet but calls moData.FillDataSetWithoutTransaction, with identical
    ''' parameter and failure rules.
    ''' </summary>
    Public Shared Function FillDataSetWithoutTransaction(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            Dim i As Integer
            Dim opParams() As OleDb.OleDbParameter
            If OpenDBConnection("TelleVia") = False Then Return Nothing
            If TellaNo.moData Is Nothing Then Return Nothing
            If TellaNo.moData.ConnectionIsOpen = False Then Return Nothing
            opParams = Nothing
            Dim dsTemp As DataSet
            i = sValues.Length
            If i > 0 Then
                ReDim opParams(0 To i - 1)
                For i = 0 To i - 1
                    opParams(i) = New OleDb.OleDbParameter
                    opParams(i).ParameterName = ""
                    opParams(i).Value = sValues(i)
                Next
            End If
            If sValues.Length = 0 Then
                dsTemp = TellaNo.moData.FillDataSetWithoutTransaction(ResCode.GetSQLStatement(sSQLID), False)
            Else
                dsTemp = TellaNo.moData.FillDataSetWithoutTransaction(ResCode.GetSQLStatement(sSQLID), opParams, False)
            End If
            Return dsTemp

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of records affected. (NOTE: This will be zero for inserts.)
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As Integer
        Try
            Dim i As Integer
            Dim opParams() As OleDb.OleDbParameter
            ' Return Nothing in an Integer function yields 0, so a missing connection reads as
            ' zero rows affected. An exception yields -1 and leaves its message in msLastError.
            If OpenDBConnection("TelleVia") = False Then Return Nothing
            If TellaNo.moData Is Nothing Then Return Nothing
            If TellaNo.moData.ConnectionIsOpen = False Then Return Nothing
            opParams = Nothing
            Dim iRecordsAffected As Integer
            i = sValues.Length
            If i > 0 Then
                ReDim opParams(0 To i - 1)
                For i = 0 To i - 1
                    opParams(i) = New OleDb.OleDbParameter
                    opParams(i).ParameterName = ""
                    opParams(i).Value = sValues(i)
                Next
            End If
            If sValues.Length = 0 Then
                iRecordsAffected = TellaNo.moData.ExecuteNonQuery(ResCode.GetSQLStatement(sSQLID), False)
            Else
                iRecordsAffected = TellaNo.moData.ExecuteNonQuery(ResCode.GetSQLStatement(sSQLID), opParams, False)
            End If
            Return iRecordsAffected

        Catch ex As Exception
            msLastError = ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Converts what moData.ExecuteScalar returns with CInt, which turns Nothing into 0 and throws
    ''' on DBNull or non-numeric text. Such exceptions and a missing connection both return 0, the
    ''' same as a real scalar of 0.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sSQLID As String, ByVal ParamArray sValues() As String) As Integer
        Try
            Dim i As Integer
            Dim opParams() As OleDb.OleDbParameter
            If OpenDBConnection("TelleVia") = False Then Return Nothing
            If TellaNo.moData Is Nothing Then Return Nothing
            If TellaNo.moData.ConnectionIsOpen = False Then Return Nothing
            opParams = Nothing
            Dim iRecordsAffected As Integer
            i = sValues.Length
            If i > 0 Then
                ReDim opParams(0 To i - 1)
                For i = 0 To i - 1
                    opParams(i) = New OleDb.OleDbParameter
                    opParams(i).ParameterName = ""
                    opParams(i).Value = sValues(i)
                Next
            End If
            If sValues.Length = 0 Then
                iRecordsAffected = CInt(TellaNo.moData.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), False))
            Else
                iRecordsAffected = CInt(TellaNo.moData.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), opParams, False))
            End If
            Return iRecordsAffected

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
