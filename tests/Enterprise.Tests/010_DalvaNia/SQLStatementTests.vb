Imports System.Text.RegularExpressions
Imports Xunit

Namespace DalvaNiaTests
    ' The named statements of DalvaNia.SQL, read through Globals.GetSQLStatement (no WPF type on this path).
    Public Class SQLStatementTests

        ''' <summary>
        ''' Each id gets as many generated values as its calls fill. For a count of 3 the values are
        ''' "O'Neil1#", "O'Neil2#" and "O'Neil3#". The closing "#" matters because
        ''' CreateDiaryAttachment fills 14 values: without it, "O'Neil1" would also be found inside
        ''' "O'Neil14".
        ''' </summary>
        <Fact>
        Public Sub GetSQLStatement_FillsEveryStatementThe010CodeNames()
            ' Each id that 010's code passes to GetSQLStatement, with the number of values its calls fill.
            Dim oCalls As New Dictionary(Of String, Integer) From {
                {"AddSuggestedCaseAssociate", 4}, {"AllowAssignToClosed", 1}, {"CheckExistingCases3", 1}, {"CheckFramework", 0},
                {"ClientNameAndDescription", 1}, {"ClientNameAndDescriptionFromTrackReference", 1}, {"CreateApptXRef", 2},
                {"CreateDiaryAttachment", 14}, {"DefaultWorkType", 1}, {"DeleteDiaryStep", 1}, {"FetchAssociateTypes", 0},
                {"FollowOnActions", 1}, {"GetAdjacentMessages", 1}, {"GetCaseDocumentList", 7}, {"GetDATCreationDetails", 1},
                {"GetDatabaseVersion", 0}, {"GetDocFolderDocuments", 2}, {"GetEmailAction", 1}, {"GetEvlavelSetting", 1},
                {"GetGlobalOutlookSettings", 0}, {"GetHandlerFromLogin", 1}, {"GetMatterDocFolderTree", 1}, {"GetSiteGuid", 0},
                {"GetSubjectLine", 3}, {"ListCaseAssociatesNamesForNewProf", 6}, {"ListDocumentClasses", 1}, {"MakeEmailAction", 7},
                {"NETSPCheckExistingCases", 6}, {"NETSPCheckExistingCasesVersion1", 5}, {"SaveDATHash", 3},
                {"SaveReasonForNotSaving", 1}, {"SelectActionCodes", 3}, {"SetRecentMatter", 2}, {"SuggestCaseAssociates", 1},
                {"UpdateAppointment", 11}, {"WorkTypes", 2}}
            For Each oCall In oCalls
                Dim asValues As String() = Enumerable.Range(1, oCall.Value).Select(Function(n) "O'Neil" & n & "#").ToArray()
                ' The values array is passed in order. The statement must come back non-blank, and
                ' the assertion message names the id that failed.
                Dim sSQL As String = DalvaNia.Globals.GetSQLStatement(oCall.Key, asValues)
                Assert.False(String.IsNullOrWhiteSpace(sSQL), oCall.Key)
                For Each sValue As String In asValues
                    ' Each value must appear with its single quote doubled, so "O'Neil1#" is
                    ' looked for as "O''Neil1#". A value inserted with its quote left as it was
                    ' fails here.
                    Assert.Contains(sValue.Replace("'", "''"), sSQL)
                Next
                ' No "%" followed by two digits may remain in the text. A slot that no value
                ' filled fails here, and the message carries the whole statement.
                Assert.False(Regex.IsMatch(sSQL, "%\d\d"), oCall.Key & ": " & sSQL)
            Next
            ' The database version check reads these columns of GetDatabaseVersion.
            Dim sVersion As String = DalvaNia.Globals.GetSQLStatement("GetDatabaseVersion")
            ' The names are matched with their brackets, as the statement spells them.
            For Each sColumn In {"[CurrentDBVersion]", "[MajorVersion]", "[MinorVersion]", "[Build]", "[Revision]"}
                Assert.Contains(sColumn, sVersion)
            Next
        End Sub
    End Class
End Namespace
