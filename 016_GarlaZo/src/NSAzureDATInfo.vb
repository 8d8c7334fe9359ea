' Lazily loads metadata for one tracked document version and caches it in fields. Each read-only
' property compares its field with a "not loaded" marker (-1, Nothing or an empty string) and, on
' a match, calls GetAzureDATInfo, which fills every field from the first row of a stored procedure
' result. If that result carries no matter and client codes, a second query looks them up by the
' matter unique ID. Errors are swallowed, so fields keep their markers and a later property read
' runs the whole load again.
Imports GalvoNix

Public Class NSAzureDATInfo
    ''' <summary>
    ''' The track reference and version are set only by the constructor and are the two parameters
    ''' of every load.
    ''' </summary>
    Private mnTrackReference As Integer = 0
    Private mnVersion As Integer = 0

    ''' <summary>
    ''' -1 means "not loaded yet"; after a successful load mnIsCurrent holds 1 or 0.
    ''' </summary>
    Private mnMatterUniqueID As Integer = -1
    Private mnIsCurrent As Integer = -1
    Private mnRetrievedVersion As Integer = -1

    ''' <summary>
    ''' Nothing means "not loaded yet"; these stay Nothing when the procedure returns no row.
    ''' </summary>
    Private msFilePath As String = Nothing
    Private msType As String = Nothing
    Private msExtension As String = Nothing
    Private msDocument As String = Nothing

    ''' <summary>
    ''' These start empty, so an empty string is their "not loaded" marker; a code that is really
    ''' empty in the database therefore triggers a fresh load on every read.
    ''' </summary>
    Private msMatterCode As String = String.Empty
    Private msClientCode As String = String.Empty

    Public Sub New(ByVal nTrackReference As Integer, ByVal nVersion As Integer)
        mnTrackReference = nTrackReference
        mnVersion = nVersion
    End Sub
    Public ReadOnly Property MatterCode As String
        Get
            If String.IsNullOrEmpty(msMatterCode) Then
                GetAzureDATInfo()
            End If

            Return msMatterCode
        End Get
    End Property
    Public ReadOnly Property ClientCode As String
        Get
            If String.IsNullOrEmpty(msClientCode) Then
                GetAzureDATInfo()
            End If

            Return msClientCode
        End Get
    End Property
    Public ReadOnly Property MatterUniqueID As Integer
        Get
            If mnMatterUniqueID = -1 Then
                GetAzureDATInfo()
            End If

            Return mnMatterUniqueID
        End Get
    End Property
    Public ReadOnly Property RetrievedVersion As Integer
        Get
            If mnRetrievedVersion = -1 Then
                GetAzureDATInfo()
            End If

            Return mnRetrievedVersion
        End Get
    End Property
    ''' <summary>
    ''' Only a failed load leaves -1 here, and -1 takes the Else branch, so IsCurrent then reports
    ''' True.
    ''' </summary>
    Public ReadOnly Property IsCurrent As Boolean
        Get
            If mnIsCurrent = -1 Then
                GetAzureDATInfo()
            End If
            If mnIsCurrent = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property FilePath As String
        Get
            If msFilePath Is Nothing Then
                GetAzureDATInfo()
            End If

            Return msFilePath
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            If msType Is Nothing Then
                GetAzureDATInfo()
            End If

            Return msType
        End Get
    End Property
    Public ReadOnly Property Extension As String
        Get
            If msExtension Is Nothing Then
                GetAzureDATInfo()
            End If

            Return msExtension
        End Get
    End Property
    Public ReadOnly Property Document As String
        Get
            If msDocument Is Nothing Then
                GetAzureDATInfo()
            End If

            Return msDocument
        End Get
    End Property

    ''' <summary>
    ''' Any property's first read fills all fields at once, so later reads of other properties skip
    ''' the database.
    ''' </summary>
    Private Sub GetAzureDATInfo()
        Dim oTrackReferenceParameter As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("TrackReference", System.Data.OleDb.OleDbType.Integer)
        oTrackReferenceParameter.Value = mnTrackReference

        Dim oVersionParameter As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("Version", System.Data.OleDb.OleDbType.Integer)
        oVersionParameter.Value = mnVersion

        Dim params() As System.Data.OleDb.OleDbParameter = {oTrackReferenceParameter, oVersionParameter}

        Dim oKHData As GalvoNix.KHData = Nothing
        Dim oRetrievalDS As System.Data.DataSet = Nothing
        Dim oRetrievalDT As System.Data.DataTable = Nothing

        Try
            oKHData = NetworkSecurity.GetKHD
            Try
                ' A failure here leaves oRetrievalDS as Nothing, so the row block below is skipped
                ' and every field keeps its marker.
                oRetrievalDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", params, False)
            Catch
            End Try

            If oRetrievalDS IsNot Nothing Then
                If oRetrievalDS.Tables IsNot Nothing Then
                    If oRetrievalDS.Tables.Count > 0 Then
                        oRetrievalDT = oRetrievalDS.Tables(0)
                        If oRetrievalDT.Rows IsNot Nothing Then
                            If oRetrievalDT.Rows.Count > 0 Then
                                Dim strMessage As String = String.Empty
                                With oRetrievalDS.Tables(0).Rows(0)
                                    ' CInt on a DBNull value throws; the outer Catch then ends the
                                    ' load, and fields already assigned keep their new values.
                                    mnMatterUniqueID = CInt(.Item("MatterUniqueID"))
                                    ' A NULL IsCurrent column counts as current.
                                    Dim bIsCurrent As Boolean = True
                                    If Not IsDBNull(.Item("IsCurrent")) Then
                                        bIsCurrent = CBool(.Item("IsCurrent"))
                                    End If
                                    If bIsCurrent Then
                                        mnIsCurrent = 1
                                    Else
                                        mnIsCurrent = 0
                                    End If
                                    mnRetrievedVersion = CInt(.Item("RetrievedVersion"))
                                    msFilePath = CStr(.Item("FilePath"))
                                    msType = CStr(.Item("Type"))
                                    msExtension = CStr(.Item("FileExtension"))
                                    msDocument = CStr(.Item("Document"))
                                    ' The codes are read only when the result has a MatterCode
                                    ' column, and ClientCode is then expected beside it.
                                    If oRetrievalDT.Columns.Contains("MatterCode") Then
                                        msMatterCode = CStr(.Item("MatterCode"))
                                        msClientCode = CStr(.Item("ClientCode"))
                                    End If
                                End With
                            End If
                        End If
                    End If
                End If
            End If

            ' Fallback for missing codes, skipped when the unique ID is 0; a failed first load
            ' leaves the ID at -1, which still passes this test.
            If String.IsNullOrEmpty(msMatterCode) AndAlso mnMatterUniqueID <> 0 Then
                ' The first results are disposed and cleared before the variables are reused, so
                ' the Finally block disposes only what is still held.
                If oRetrievalDT IsNot Nothing Then
                    Try
                        oRetrievalDT.Dispose()
                    Catch
                    End Try
                    oRetrievalDT = Nothing
                End If
                If oRetrievalDS IsNot Nothing Then
                    Try
                        oRetrievalDS.Dispose()
                    Catch
                    End Try
                    oRetrievalDS = Nothing
                End If

                Try
                    ' The ID is an Integer, so its text is digits with an optional minus sign,
                    ' e.g. "1234" or "-1".
                    Dim sSelect As String = "SELECT [MAT].[Code] AS [MatterCode], [MAT].[ClientCode] AS [ClientCode] FROM [dbo].[matters] [MAT] where [MAT].[uniqueid] = " + mnMatterUniqueID.ToString()
                    oRetrievalDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSelect)
                    If oRetrievalDS IsNot Nothing Then
                        If oRetrievalDS.Tables IsNot Nothing Then
                            If oRetrievalDS.Tables.Count > 0 Then
                                oRetrievalDT = oRetrievalDS.Tables(0)
                                ' Rows(0) throws when no matter matches; the Catch below leaves
                                ' both codes empty.
                                msMatterCode = CStr(oRetrievalDT.Rows(0).Item("MatterCode"))
                                msClientCode = CStr(oRetrievalDT.Rows(0).Item("ClientCode"))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch
        Finally
            ' The Finally block runs on success and on failure, and each Dispose sits in its own
            ' Try, so a failure in one still lets the rest run, ending with the data object
            ' obtained at the start.
            If oRetrievalDT IsNot Nothing Then
                Try
                    oRetrievalDT.Dispose()
                Catch
                End Try
                oRetrievalDT = Nothing
            End If
            If oRetrievalDS IsNot Nothing Then
                Try
                    oRetrievalDS.Dispose()
                Catch
                End Try
                oRetrievalDS = Nothing
            End If

            If oKHData IsNot Nothing Then
                Try
                    oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing
            End If
        End Try
    End Sub
End Class
