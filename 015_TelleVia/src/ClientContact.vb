' Loads the contacts of one case through DBCode.FillDataSet and exposes each as a ClientContact
' for data binding. ListClients turns each row of the first returned table into an instance, and
' KeyedListClients re-indexes that list by Seq. ClientFullName derives a display name from the
' loaded fields. Only Selected raises PropertyChanged, so bound UI is not told of later changes to
' the other properties.
Imports System.Data.SqlClient
Imports SolveTra
Imports System.ComponentModel
Imports System.Windows.Controls
Imports GalvoNix
Imports ZenroTro

Class ClientContact
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every instance, including those built by ListClients, starts with selection enabled, while
    ''' Selected starts False.
    ''' </summary>
    Sub New()
        SelectionEnabled = True
    End Sub

    Private mbSelected As Boolean

    Public Property SelectionEnabled As Boolean
    Public Property Selected As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal value As Boolean)
            mbSelected = value
            ' Raises on every assignment, even when the value is unchanged.
            NotifyPropertyChanged("Selected")
        End Set
    End Property

    Public Property CaseCode As String
    Public Property ClientCode As String
    Public Property Seq As Integer
    Public Property FirstName As String
    Public Property Surname As String
    Public Property Address As String
    Public Property WorkPhone As String
    Public Property Initials As String
    Public Property Title As String
    Public Property FullName As String
    Public Property Salutation As String
    Public Property SSNumber As String
    Public Property FullAddress As String
    Public Property HomePhone As String
    Public Property Mobile As String
    Public Property EmailAddress As String
    Public Property PPSNo As String
    Public Property Dob As Date
    Public Property MarriageDate As Date
    Public Property Occupation As String
    Public Property DateOfDeath As Date
    Public Property MaritalStatus As String
    Public Property Marketing As String
    Public Property County As String
    Public Property PostalCode As String
    Public Property FaxNumber As String
    Public Property BankName As String
    Public Property BankAddress As String
    Public Property BankSortCode As String
    Public Property BankAccNo As String
    Public Property IBAN As String
    Public Property BIC As String
    Public Property Search As String
    ''' <summary>
    ''' Returns a non-empty FullName as stored, untrimmed. Otherwise it joins the trimmed FirstName
    ''' and Surname with one space, skipping either if null or empty. Example: an empty FullName
    ''' with FirstName " Ann " and Surname "Lee" gives "Ann Lee"; only Surname "Lee" gives "Lee";
    ''' all empty gives an empty string.
    ''' </summary>
    Public ReadOnly Property ClientFullName As String
        Get
            If Not (String.IsNullOrEmpty(FullName)) Then
                Return FullName
            Else
                Dim sName As String = String.Empty
                If Not (String.IsNullOrEmpty(FirstName)) Then
                    If Not (String.IsNullOrEmpty(sName)) Then
                        sName &= " "
                    End If
                    sName &= FirstName.Trim()
                End If
                If Not (String.IsNullOrEmpty(Surname)) Then
                    If Not (String.IsNullOrEmpty(sName)) Then
                        sName &= " "
                    End If
                    sName &= Surname.Trim()
                End If
                Return sName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keys the result of ListClients by Seq. Dictionary.Add throws ArgumentException if two rows
    ''' share a Seq, so sequence numbers must be unique within a case. An empty list yields an empty
    ''' dictionary.
    ''' </summary>
    Public Shared Function KeyedListClients(ByVal sCaseCode As String) As Dictionary(Of Integer, ClientContact)
        Dim oList As New Dictionary(Of Integer, ClientContact)
        Dim oData As List(Of ClientContact) = ListClients(sCaseCode)
        For Each oCC As ClientContact In oData
            oList.Add(oCC.Seq, oCC)
        Next
        Return oList
    End Function

    Public Shared Function ListClients(ByVal sCaseCode As String) As List(Of ClientContact)
        Dim oList As New List(Of ClientContact)
        Dim ds As DataSet = Nothing
        ' Any exception from the fetch is discarded, leaving ds Nothing, so a failed query returns
        ' an empty list, the same as a case with no contacts.
        Try
            ds = DBCode.FillDataSet("SelectClientContactForDocGen", sCaseCode)
        Catch ex As Exception

        End Try
        ' Only the first table is read, and only when it exists and has rows.
        If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count <> 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count <> 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                Dim oClient As New ClientContact()
                oClient.CaseCode = sCaseCode
                ' CStr throws InvalidCastException on DBNull, so these text columns must not be
                ' NULL. This loop is not inside a Try, so such an exception reaches the caller.
                oClient.ClientCode = CStr(row("ClientCode"))
                oClient.Seq = CInt(row("No"))
                oClient.FirstName = CStr(row("FirstName"))
                oClient.Surname = CStr(row("Surname"))
                oClient.Address = CStr(row("Address"))
                oClient.WorkPhone = CStr(row("WorkPhone"))
                oClient.Initials = CStr(row("Initials"))
                oClient.Title = CStr(row("Title"))
                oClient.FullName = CStr(row("FullName"))
                oClient.Salutation = CStr(row("Salutation"))
                oClient.SSNumber = CStr(row("SSNumber"))
                oClient.FullAddress = CStr(row("FullAddress"))
                oClient.HomePhone = CStr(row("HomePhone"))
                oClient.Mobile = CStr(row("Mobile"))
                oClient.EmailAddress = CStr(row("EmailAddress"))
                oClient.PPSNo = CStr(row("PPSNo"))
                ' The three date columns are nullable. NULL becomes Nothing, which for a Date is
                ' Date.MinValue, so callers test for that value rather than for null.
                If IsDBNull(row("Dob")) Then oClient.Dob = Nothing Else oClient.Dob = CDate(row("Dob"))
                If IsDBNull(row("MarriageDate")) Then oClient.MarriageDate = Nothing Else oClient.MarriageDate = CDate(row("MarriageDate"))
                oClient.Occupation = CStr(row("Occupation"))
                If IsDBNull(row("DateOfDeath")) Then oClient.DateOfDeath = Nothing Else oClient.DateOfDeath = CDate(row("DateOfDeath"))
                oClient.MaritalStatus = CStr(row("MaritalStatus"))
                oClient.Marketing = CStr(row("Marketing"))
                oClient.County = CStr(row("County"))
                oClient.PostalCode = CStr(row("PostalCode"))
                oClient.FaxNumber = CStr(row("FaxNumber"))
                oClient.BankName = CStr(row("BankName"))
                oClient.BankAddress = CStr(row("BankAddress"))
                oClient.BankSortCode = CStr(row("BankSortCode"))
                oClient.BankAccNo = CStr(row("BankAccNo"))
                oClient.IBAN = CStr(row("IBAN"))
                oClient.BIC = CStr(row("BIC"))
                ' Search is not read from the row, and every loaded contact starts with an empty
                ' string.
                oClient.Search = String.Empty
                oList.Add(oClient)
            Next
        End If
        Try
            ' Disposes the DataSet once its rows are copied into objects, and ignores any error
            ' from disposing.
            If ds IsNot Nothing Then ds.Dispose()
        Catch
        End Try
        Try
            ds = Nothing
        Catch
        End Try
        Return oList
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this instance as the sender and the given property name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
