''' <summary>
''' Eight IComparer(Of cIM2Document) classes supply an ascending and a descending order for each of
''' four keys, for use with sorting methods such as List.Sort. Three keys are text: wstype,
''' optionally extended by type, then id, then name. Each text key is lowered, and a Nothing or
''' empty value becomes an empty string, so such documents sort first in ascending order. The fourth
''' key is edit_date, compared as a Date. Each descending class repeats its ascending twin's key
''' building and only swaps the 1 and -1 results, so a change to one must be copied to the other.
''' </summary>
Friend Class cIM2DocumentComparewstypeasc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    ''' <summary>
    ''' x and y must not be Nothing, because their members are read without a check. Lowering both
    ''' keys makes the order case-insensitive, so "PDF" and "pdf" compare equal.
    ''' </summary>
    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        If String.IsNullOrEmpty(x.wstype) Then
            CtrX = String.Empty
        Else
            CtrX = x.wstype.ToLower
        End If

        ' The type is appended only when both extension and type are set. For example, wstype
        ' "Doc" with extension "pdf" and type "A" gives "doca". The same document without an
        ' extension gives "doc", which ranks before "doca".
        If Not String.IsNullOrEmpty(x.extension) AndAlso Not String.IsNullOrEmpty(x.type) Then CtrX = CtrX & x.type.ToLower

        Dim CtrY As String

        If String.IsNullOrEmpty(y.wstype) Then
            CtrY = String.Empty
        Else
            CtrY = y.wstype.ToLower
        End If

        If Not String.IsNullOrEmpty(y.extension) AndAlso Not String.IsNullOrEmpty(y.type) Then CtrY = CtrY & y.type.ToLower

        ' The < and > operators on strings follow the project's Option Compare setting, so the
        ' order is ordinal under Binary and culture-aware under Text.
        If CtrX < CtrY Then
            Return -1
        ElseIf CtrX > CtrY Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentComparewstypedesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        If String.IsNullOrEmpty(x.wstype) Then
            CtrX = String.Empty
        Else
            CtrX = x.wstype.ToLower
        End If

        If Not String.IsNullOrEmpty(x.extension) AndAlso Not String.IsNullOrEmpty(x.type) Then CtrX = CtrX & x.type.ToLower

        Dim CtrY As String

        If String.IsNullOrEmpty(y.wstype) Then
            CtrY = String.Empty
        Else
            CtrY = y.wstype.ToLower
        End If

        If Not String.IsNullOrEmpty(y.extension) AndAlso Not String.IsNullOrEmpty(y.type) Then CtrY = CtrY & y.type.ToLower

        ' With the results inverted, larger keys come first, so "doca" precedes "doc" and empty
        ' keys land last.
        If CtrX < CtrY Then
            Return 1
        ElseIf CtrX > CtrY Then
            Return -1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentCompareidasc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        ' Ids are compared as lowered text, not as numbers, so "10" sorts before "9".
        If String.IsNullOrEmpty(x.id) Then
            CtrX = String.Empty
        Else
            CtrX = x.id.ToLower
        End If

        Dim CtrY As String

        If String.IsNullOrEmpty(y.id) Then
            CtrY = String.Empty
        Else
            CtrY = y.id.ToLower
        End If

        If CtrX < CtrY Then
            Return -1
        ElseIf CtrX > CtrY Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentCompareiddesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        If String.IsNullOrEmpty(x.id) Then
            CtrX = String.Empty
        Else
            CtrX = x.id.ToLower
        End If

        Dim CtrY As String

        If String.IsNullOrEmpty(y.id) Then
            CtrY = String.Empty
        Else
            CtrY = y.id.ToLower
        End If

        ' Returning 0 for equal ids leaves their relative order to the sort method, and List.Sort
        ' does not keep that order stable.
        If CtrX < CtrY Then
            Return 1
        ElseIf CtrX > CtrY Then
            Return -1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentComparenameasc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        ' Nothing and "" both become "", so unnamed documents group together at the start of an
        ' ascending sort.
        If String.IsNullOrEmpty(x.name) Then
            CtrX = String.Empty
        Else
            CtrX = x.name.ToLower
        End If

        Dim CtrY As String

        If String.IsNullOrEmpty(y.name) Then
            CtrY = String.Empty
        Else
            CtrY = y.name.ToLower
        End If

        If CtrX < CtrY Then
            Return -1
        ElseIf CtrX > CtrY Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentComparenamedesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As String

        If String.IsNullOrEmpty(x.name) Then
            CtrX = String.Empty
        Else
            CtrX = x.name.ToLower
        End If

        Dim CtrY As String

        If String.IsNullOrEmpty(y.name) Then
            CtrY = String.Empty
        Else
            CtrY = y.name.ToLower
        End If

        ' The swapped returns place names later in the alphabet first.
        If CtrX < CtrY Then
            Return 1
        ElseIf CtrX > CtrY Then
            Return -1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentCompareeditasc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As Date
        Dim CtrY As Date

        ' The dates are compared as Date values, so the time of day counts and no culture or text
        ' rules apply.
        CtrX = x.edit_date
        CtrY = y.edit_date

        If CtrX < CtrY Then
            Return -1
        ElseIf CtrX > CtrY Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class

Friend Class cIM2DocumentCompareeditdesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        Dim CtrX As Date
        Dim CtrY As Date

        CtrX = x.edit_date
        CtrY = y.edit_date

        ' Later edit dates come first. Only identical dates, equal down to the tick, return 0.
        If CtrX < CtrY Then
            Return 1
        ElseIf CtrX > CtrY Then
            Return -1
        Else
            Return 0
        End If

    End Function

End Class
