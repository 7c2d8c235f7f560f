''' <summary>
''' The jobs of CommonDataController and QuestionnaireDataController, each test run through both
''' where both have the job.
''' </summary>
Public Class DataControllerTests

    <Theory>
    <InlineData("Common")>
    <InlineData("Questionnaire")>
    Public Sub UserDataSetByTableNameWritesAnEditAndAnInsertBack(Kind As String)
        ' Kind picks which controller ControllerJobs wraps, so the same steps check both.
        Dim Jobs As New ControllerJobs(Kind)
        NewDatabase(Jobs, ("Ann", 4, True), ("Bob", 5, False))

        Dim Answers As DataTable = Jobs.UserDataSet("Answers").Tables(0)
        Assert.Equal(2, Answers.Rows.Count)
        Answers.Rows(0)("Score") = 3
        Dim NewAnswer As DataRow = Answers.NewRow()
        NewAnswer("Name") = "Cid"
        NewAnswer("Score") = 2
        Answers.Rows.Add(NewAnswer)
        Jobs.WriteBack(Answers.DataSet)

        ' The database's identity is filled back into the new row: 3, after the seeded 1 and 2.
        Assert.Equal(Of Object)(3, NewAnswer("Id"))
        Dim Stored = ReadAnswers(Jobs)
        ' ReadAnswers orders by Id, so the inserted row comes last.
        Assert.Equal({3, 5, 2}, From Row As DataRow In Stored Select CInt(Row("Score")))
        Assert.Equal(Of Object)("Cid", Stored(2)("Name"))
    End Sub

    <Theory>
    <InlineData("Common")>
    <InlineData("Questionnaire")>
    Public Sub UserDataSetBySqlLoadsTheQueryRerunsItAndGivesNothingWhenItFails(Kind As String)
        Dim Jobs As New ControllerJobs(Kind)
        Dim Connection = NewDatabase(Jobs, ("Ann", 4, True), ("Bob", 5, False))

        ' A query after another table's keeps only its own columns.
        Jobs.UserDataSet("Answers")
        ' Only Bob has a Score above 4, and the result keeps just the two selected columns.
        Dim Answers As DataTable = Jobs.UserDataSet("Select [Id], [Name] From [Answers] Where [Score] > 4").Tables(0)
        Assert.Equal(2, Answers.Columns.Count)
        Assert.Equal(Of Object)("Bob", Answers.Rows.Cast(Of DataRow).Single()("Name"))
        ' Cid goes in through the connection, behind the controller's back.
        AddAnswer(Connection, "Cid", 6, False)
        ' Nothing reruns the last query, which now also matches Cid's 6, giving two rows.
        Assert.Equal(2, Jobs.UserDataSet(Nothing).Tables(0).Rows.Count)

        ' A failing query gives Nothing rather than raising.
        Assert.Null(Jobs.UserDataSet("Select * From [Missing]"))
    End Sub

    <Fact>
    Public Sub UserDataSetMarksARowChangedUnderneathAsAConcurrencyViolation()
        Dim Jobs As New ControllerJobs("Common")
        NewDatabase(Jobs, ("Ann", 4, True), ("Bob", 5, False))

        Dim Answers As DataTable = Jobs.UserDataSet("Answers").Tables(0)
        ' Ann's stored score changes after the load, so her loaded row no longer matches the
        ' database.
        Execute(Jobs.Connect(), "UPDATE [Answers] SET [Score] = @v0 WHERE [Name] = @v1", 9, "Ann")
        Answers.Rows(0)("Score") = 3
        Answers.Rows(1)("Score") = 1
        ' Both rows are edited, but only Bob's row still matches what is stored.
        Jobs.WriteBack(Answers.DataSet)

        Assert.Equal("Optimistic Concurrency Violation!", Answers.Rows(0).RowError)
        ' Ann keeps the 9 written underneath while Bob's 1 is still saved, so one failed row does
        ' not stop the others.
        Assert.Equal({9, 1}, From Row As DataRow In ReadAnswers(Jobs) Select CInt(Row("Score")))
    End Sub

    <Theory>
    <InlineData("Common")>
    <InlineData("Questionnaire")>
    Public Sub GetRowDataBySqlAsStringGivesAHeaderLineAndOneLinePerRow(Kind As String)
        Dim Jobs As New ControllerJobs(Kind)
        NewDatabase(Jobs, ("Ann", 4, True), ("Bob", 5, False))

        ' An empty field list makes the header from the query's own columns; booleans come out as
        ' -1 and 0.
        Assert.Equal("Id" & vbTab & "Name" & vbTab & "Done" & vbCrLf & "1" & vbTab & "Ann" & vbTab & "-1" & vbCrLf & "2" & vbTab & "Bob" & vbTab & "0",
                     Jobs.GetRowDataBySqlAsString("Select [Id], [Name], [Done] From [Answers]", ""))
        ' The field list picks and orders the columns, so Score comes before Name even with Select
        ' *.
        Assert.Equal("Score" & vbTab & "Name" & vbCrLf & "4" & vbTab & "Ann" & vbCrLf & "5" & vbTab & "Bob",
                     Jobs.GetRowDataBySqlAsString("Select * From [Answers]", "Score" & vbTab & "Name"))
        ' A query without rows gives Nothing.
        Assert.Null(Jobs.GetRowDataBySqlAsString("Select * From [Answers] Where [Score] > 5", ""))

        ' Tabs and line breaks in text go out marked as the save side reads them, and a null flag
        ' as an empty value; a field that is not in the result gives Nothing.
        Execute(Jobs.Connect(), "INSERT INTO [Answers] ([Name]) VALUES (@v0)", "a" & vbTab & "b" & vbCrLf)
        ' Only the inserted row has a null Score; CR and LF each get their own marker pair, so two
        ' Chr(11) meet between them.
        Assert.Equal("Name" & vbTab & "Done" & vbCrLf & "a" & Chr(11) & "TAB" & Chr(11) & "b" & Chr(11) & "CR" & Chr(11) & Chr(11) & "LF" & Chr(11) & vbTab,
                     Jobs.GetRowDataBySqlAsString("Select * From [Answers] Where [Score] Is Null", "Name" & vbTab & "Done"))
        Assert.Null(Jobs.GetRowDataBySqlAsString("Select * From [Answers]", "Name" & vbTab & "Missing"))
    End Sub

    <Theory>
    <InlineData("Common", "SaveRowDataBySql")>
    <InlineData("Common", "SaveDataSetBySql")>
    <InlineData("Questionnaire", "SaveRowDataBySql")>
    <InlineData("Questionnaire", "SaveDataSetBySql")>
    Public Sub SaveAddsAMissingRowOnlyWhenAskedAndUpdatesAnExistingOne(Kind As String, Method As String)
        ' The same steps run through SaveRowDataBySql or SaveDataSetBySql, chosen by name.
        Dim Jobs As New ControllerJobs(Kind)
        ' The first identity is used up, so the new row's Id tells the identity from a count.
        Dim Connection = NewDatabase(Jobs, ("Old", 1, False))
        ' The table is now empty, but identity 1 is used up.
        Execute(Connection, "DELETE FROM [Answers]")
        ' The first line names the columns and each further line is one row, fields split by tabs.
        Dim Data As String = "Name" & vbTab & "Score" & vbCrLf & "Ann" & vbTab & "4"

        ' With AddIfNotExists False an empty select adds nothing, and the count comes back as "0".
        Assert.Equal("0", Jobs.Save(Method, "Select * From [Answers]", Data, False))
        ' Without a key column in the select no update command can be built, so nothing is added.
        Assert.Equal("0", Jobs.Save(Method, "Select [Name], [Score] From [Answers]", Data, True))
        Assert.Empty(ReadAnswers(Jobs))
        ' The answer is the saved row's Id as text: 2, since 1 was used up.
        Assert.Equal("2", Jobs.Save(Method, "Select * From [Answers]", Data, True))
        ' The select now finds Ann's row, so Score 7 is written over it and its Id comes back
        ' instead of a new row being added.
        Assert.Equal("2", Jobs.Save(Method, "Select [Id], [Score] From [Answers]", "Score" & vbCrLf & "7", True))

        ' Single shows no second row was made, and Name is kept from the first save.
        Dim Stored = ReadAnswers(Jobs).Cast(Of DataRow).Single()
        Assert.Equal(Of Object)("Ann", Stored("Name"))
        Assert.Equal(Of Object)(7, Stored("Score"))
    End Sub

    <Theory>
    <InlineData("Common", "SaveRowDataBySql")>
    <InlineData("Common", "SaveDataSetBySql")>
    <InlineData("Questionnaire", "SaveRowDataBySql")>
    <InlineData("Questionnaire", "SaveDataSetBySql")>
    Public Sub SaveConvertsTheClientTextByColumnType(Kind As String, Method As String)
        Dim Jobs As New ControllerJobs(Kind)
        NewDatabase(Jobs)
        Dim Marked As String = "a" & Chr(11) & "TAB" & Chr(11) & "b" & Chr(11) & "CR" & Chr(11) & Chr(11) & "LF" & Chr(11) & "c"
        Dim Names As String = Join({"Name", "Score", "Done", "Due", "Price", "Rate"}, vbTab)

        ' Each text is converted by its column's type; the answer is the new row's Id, 1 in a
        ' fresh table.
        Assert.Equal("1", Jobs.Save(Method, "Select * From [Answers]", Names & vbCrLf & Join({Marked, "12ab", "-1", "1.25", "12.5", "2.5"}, vbTab), True))
        Dim Stored = ReadAnswers(Jobs)(0)
        Assert.Equal(Of Object)("a" & vbTab & "b" & vbCr & vbLf & "c", Stored("Name"))
        ' The integer column keeps the leading digits of "12ab".
        Assert.Equal(Of Object)(12, Stored("Score"))
        ' "-1" reads as True, the same form GetRowDataBySqlAsString writes.
        Assert.Equal(Of Object)(True, Stored("Done"))
        ' "1.25" is read as an OLE Automation day count from 30 December 1899, so a quarter day
        ' past day 1 gives 06:00 the next day.
        Assert.Equal(Of Object)(New Date(1899, 12, 31, 6, 0, 0), Stored("Due"))
        Assert.Equal(Of Object)(12.5D, Stored("Price"))
        Assert.Equal(Of Object)(2.5, Stored("Rate"))

        ' Five tabs give six empty fields, and each one stores a null over the existing row.
        Assert.Equal("1", Jobs.Save(Method, "Select * From [Answers]", Names & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab, False))
        Stored = ReadAnswers(Jobs)(0)
        Assert.All(Split(Names, vbTab), Sub(Name) Assert.Equal(Of Object)(DBNull.Value, Stored(Name)))

        ' A header line without a data row saves nothing.
        Assert.Equal("0", Jobs.Save(Method, "Select * From [Answers]", "Score", False))
    End Sub

    <Theory>
    <InlineData("Common")>
    <InlineData("Questionnaire")>
    Public Sub TwoCallersSavingAtOnceEachGetTheIdOfTheirOwnRow(Kind As String)
        Dim Jobs As New ControllerJobs(Kind)
        NewDatabase(Jobs)

        ' A ConcurrentBag takes adds from both tasks at once.
        Dim Saved As New Concurrent.ConcurrentBag(Of (Name As String, Id As String))
        Task.WaitAll(Enumerable.Range(0, 2).Select(Function(Caller) Task.Run(
            Sub()
                For i As Integer = 1 To 50
                    Dim Name As String = Caller & "-" & i
                    ' Id 0 matches no row, so each call adds a row and returns its Id.
                    Saved.Add((Name, Jobs.SaveRowDataBySql("Select * From [Answers] Where [Id] = 0", "Name" & vbCrLf & Name, True)))
                Next
            End Sub)).ToArray())

        ' ToDictionary would raise on a repeated Id, so this also checks that the Ids are unique.
        Dim Stored = ReadAnswers(Jobs).Cast(Of DataRow).ToDictionary(Function(Row) CStr(Row("Id")), Function(Row) CStr(Row("Name")))
        ' Two callers times 50 saves makes 100 rows.
        Assert.Equal(100, Stored.Count)
        ' Each returned Id must lead to the caller's own name, never to a row another call added.
        Assert.All(Saved, Sub(Answer) Assert.Equal(Answer.Name, Stored.GetValueOrDefault(Answer.Id)))
    End Sub

    <Fact>
    Public Sub AMissingConnectionStringGivesNothingForCommonAndRaisesForQuestionnaire()
        ' The exe's configuration file is opened so that the connection strings can be changed on
        ' disk.
        Dim Config = Configuration.ConfigurationManager.OpenExeConfiguration(Configuration.ConfigurationUserLevel.None)
        Dim Strings = Config.ConnectionStrings.ConnectionStrings
        Dim Saved = {Strings("CommonConnData"), Strings("QuestionnaireConnData")}
        Array.ForEach(Saved, Sub(Setting) Strings.Remove(Setting))
        Config.Save()
        ' Without the refresh, ConfigurationManager would keep serving the cached strings.
        Configuration.ConfigurationManager.RefreshSection("connectionStrings")
        Try
            ' Without its string, Common gives Nothing while Questionnaire raises.
            Assert.Null(CommonDataController.GetAdoConnection())
            Assert.ThrowsAny(Of Exception)(Function() QuestionnaireDataController.GetAdoConnection())
        Finally
            ' The settings are rebuilt from their saved names and strings in Finally, so later
            ' tests connect again even when an assert fails.
            Array.ForEach(Saved, Sub(Setting) Strings.Add(New Configuration.ConnectionStringSettings(Setting.Name, Setting.ConnectionString)))
            Config.Save()
            Configuration.ConfigurationManager.RefreshSection("connectionStrings")
        End Try
    End Sub

End Class
