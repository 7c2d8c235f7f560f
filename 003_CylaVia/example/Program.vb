''' <summary>
''' Creates a table of answers through the questionnaire connection, loads it with UserDataSet,
''' edits one row and adds one, writes them back and prints the rows and the new row's Id.
''' </summary>
Module Program

    Sub Main()
        Dim Connection = QuestionnaireDataController.GetAdoConnection()
        Dim Command = Connection.CreateCommand()
        ' Dropping the table first lets the example run again and start from the same two seeded
        ' rows.
        Command.CommandText = "DROP TABLE IF EXISTS [Answers]"
        Command.ExecuteNonQuery()
        Command.CommandText = "CREATE TABLE [Answers] ([Id] INTEGER PRIMARY KEY AUTOINCREMENT, [Question] VARCHAR(100), [Score] INTEGER)"
        Command.ExecuteNonQuery()
        ' Each seed is a tuple whose Item1 is the question and Item2 the score.
        For Each Seed In {("How clear was the course?", 4), ("Would you come again?", 5)}
            Dim Insert = Connection.CreateCommand()
            Insert.CommandText = "INSERT INTO [Answers] ([Question], [Score]) VALUES (@Question, @Score)"
            AddParameter(Insert, "@Question", Seed.Item1)
            AddParameter(Insert, "@Score", Seed.Item2)
            Insert.ExecuteNonQuery()
        Next

        Dim Controller As New QuestionnaireDataController
        ' A plain table name loads the whole table as the first table of the returned DataSet.
        Dim Answers As DataTable = Controller.UserDataSet("Answers").Tables(0)
        Answers.Rows(0)("Score") = 3
        Dim NewAnswer As DataRow = Answers.NewRow()
        NewAnswer("Question") = "What should change?"
        NewAnswer("Score") = 2
        Answers.Rows.Add(NewAnswer)
        ' Assigning the DataSet writes the edit and the new row back; the database's identity is
        ' then filled into NewAnswer, so Id is 3 after the two seeds.
        Controller.UserDataSet = Answers.DataSet
        Console.WriteLine("New row's Id: " & NewAnswer("Id"))

        ' Passing the table name again reloads the rows from the database, so the printout shows
        ' what was stored.
        For Each Row As DataRow In Controller.UserDataSet("Answers").Tables(0).Rows
            Console.WriteLine(Row("Id") & vbTab & Row("Question") & vbTab & Row("Score"))
        Next
    End Sub

    ''' <summary>
    ''' The parameter is made through the provider-neutral DbCommand, so it fits whatever connection
    ''' GetAdoConnection hands out.
    ''' </summary>
    Private Sub AddParameter(Command As DbCommand, Name As String, Value As Object)
        Dim Parameter = Command.CreateParameter()
        Parameter.ParameterName = Name
        Parameter.Value = Value
        Command.Parameters.Add(Parameter)
    End Sub

End Module
