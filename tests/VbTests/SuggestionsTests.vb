Imports DotNetNuke

' 001's data layer on the SQL Server stand-in; each test works in modules of its own, from first on.
Public Class SuggestionsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own SuggestionsDB and its
    ''' own value of first.
    ''' </summary>
    Private ReadOnly db As New SuggestionsDB()
    ''' <summary>
    ''' The fresh Guid's hash masked with &amp;HFFFFFF is between 0 and 16777215; for example,
    ''' &amp;H12345678 gives &amp;H345678. Tests use first and first + 1, so runs seldom share
    ''' module ids.
    ''' </summary>
    Private ReadOnly first As Integer = Guid.NewGuid().GetHashCode() And &HFFFFFF

    ' The values of one column of a reader's rows; closes the reader.
    Private Shared Function Column(ByVal reader As SqlDataReader, ByVal name As String) As List(Of String)
        Dim values As New List(Of String)
        While reader.Read()
            values.Add(Convert.ToString(reader(name)))
        End While
        reader.Close()
        Return values
    End Function

    Private Function AddType(ByVal moduleId As Integer, ByVal type As String) As Integer
        ' AddSuggestionType returns a reader whose first row holds the new id; if it returns no
        ' row, index 0 throws.
        Return CInt(Column(db.AddSuggestionType(moduleId, type), "suggestiontypeid")(0))
    End Function

    <Fact>
    Public Sub SuggestionsAreAddedListedUpdatedAndDeleted()
        Dim feature As Integer = AddType(first, "Feature")
        Dim bug As Integer = AddType(first, "Bug")
        db.AddSuggestion(first, feature, "ann", "Dark mode", "Easier on the eyes")
        db.AddSuggestion(first, bug, "bob", "Login loops", "After a password change")
        ' The rows are expected in the order they were added: Feature before Bug.
        Assert.Equal({"Feature", "Bug"}, Column(db.GetSuggestions(first), "suggestiontype"))
        ' A second call is needed because Column closed the previous reader.
        Dim ids As List(Of String) = Column(db.GetSuggestions(first), "suggestionid")

        db.UpdateSuggestion(CInt(ids(0)), bug, "ann", "Dark theme", "For the night")
        Dim reader As SqlDataReader = db.GetSingleSuggestion(CInt(ids(0)), first)
        Assert.True(reader.Read())
        Assert.Equal("Dark theme|For the night|Bug", reader("title") & "|" & reader("description") & "|" & reader("suggestiontype"))
        reader.Close()
        ' The same suggestion asked for under another module id gives no rows, so the lookup also
        ' filters by module.
        Assert.Empty(Column(db.GetSingleSuggestion(CInt(ids(0)), first + 1), "title"))

        db.DeleteSuggestion(CInt(ids(1)))
        Assert.Equal({"Dark theme"}, Column(db.GetSuggestions(first), "title"))
    End Sub

    <Fact>
    Public Sub SuggestionTypesAreAddedListedUpdatedAndDeleted()
        Dim idea As Integer = AddType(first, "Idea")
        Dim question As Integer = AddType(first, "Question")
        ' The update returns a reader; Column reads and closes it, and the ids are not used.
        Column(db.UpdateSuggestionType(idea, first, "Proposal"), "suggestiontypeid")
        Column(db.DeleteSuggestionType(question, first), "suggestiontypeid")
        Assert.Equal({"Proposal"}, Column(db.GetSuggestionTypes(first), "suggestiontype"))
        ' Module first + 1 holds no types, which shows that the listing is per module.
        Assert.Empty(Column(db.GetSuggestionTypes(first + 1), "suggestiontype"))
    End Sub

    <Fact>
    Public Sub ModulesThatHoldSuggestionsAreListedForAllTabsOrOne()
        ' These titles come from data the test does not create; tab 2 holds only the forum module.
        Assert.Equal({"Site suggestions", "Forum suggestions"}, Column(db.GetSuggestionModulesAllTabs(), "moduletitle"))
        Assert.Equal({"Forum suggestions"}, Column(db.GetSuggestionModulesThisTab(2), "moduletitle"))
    End Sub

    <Fact>
    Public Sub AFailingProcedureRaisesSqlExceptionAndTheNextCallWorks()
        Dim used As Integer = AddType(first, "Used")
        db.AddSuggestion(first, used, "ann", "Keep me", "")
        ' A type still used by a suggestion can't be deleted: the database's foreign key error
        ' surfaces as a SqlException.
        Dim e As SqlException = Assert.Throws(Of SqlException)(Function() db.DeleteSuggestionType(used, first))
        Assert.Contains("foreign key", e.Message)
        ' After the failure, the type is still listed, and the same SuggestionsDB answers the next
        ' call.
        Assert.Equal({"Used"}, Column(db.GetSuggestionTypes(first), "suggestiontype"))
    End Sub
End Class
