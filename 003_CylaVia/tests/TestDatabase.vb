' The tests share the controllers' connections and the |DataDirectory| they open, so they run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test a database file of its own and reads it back without the controllers.
''' </summary>
Friend Module TestDatabase

    ''' <summary>
    ''' Points |DataDirectory| of App.config at a new folder, so that the next open of a shared
    ''' connection makes a new database file there, and creates the Answers table through it with
    ''' the given answers.
    ''' </summary>
    Friend Function NewDatabase(Jobs As ControllerJobs, ParamArray Answers As (Name As String, Score As Integer, Done As Boolean)()) As OleDb.OleDbConnection
        CommonDataController.CloseAdoConnection()
        QuestionnaireDataController.CloseAdoConnection()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder & IO.Path.DirectorySeparatorChar)

        Dim Connection As OleDb.OleDbConnection = Jobs.Connect()
        Execute(Connection, "CREATE TABLE [Answers] ([Id] INTEGER PRIMARY KEY AUTOINCREMENT, [Name] VARCHAR(50), [Score] INTEGER, [Done] BOOLEAN, [Due] DATETIME, [Price] DECIMAL, [Rate] DOUBLE)")
        For Each Answer In Answers
            AddAnswer(Connection, Answer.Name, Answer.Score, Answer.Done)
        Next
        Return Connection
    End Function

    ''' <summary>
    ''' Runs Sql with Values bound in order to @v0, @v1 and so on.
    ''' </summary>
    Friend Sub Execute(Connection As OleDb.OleDbConnection, Sql As String, ParamArray Values As Object())
        Dim Command As New OleDb.OleDbCommand(Sql, Connection)
        For i As Integer = 0 To Values.Length - 1
            Dim Parameter = Command.CreateParameter()
            Parameter.ParameterName = "@v" & i
            Parameter.Value = Values(i)
            Command.Parameters.Add(Parameter)
        Next
        Command.ExecuteNonQuery()
    End Sub

    Friend Sub AddAnswer(Connection As OleDb.OleDbConnection, Name As String, Score As Integer, Done As Boolean)
        Execute(Connection, "INSERT INTO [Answers] ([Name], [Score], [Done]) VALUES (@v0, @v1, @v2)", Name, Score, Done)
    End Sub

    Friend Function ReadAnswers(Jobs As ControllerJobs) As DataRowCollection
        Dim Answers As New DataSet
        Call New OleDb.OleDbDataAdapter("Select * From [Answers] Order By [Id]", Jobs.Connect()).Fill(Answers)
        Return Answers.Tables(0).Rows
    End Function

End Module

''' <summary>
''' The jobs of one new controller of either kind, "Common" or "Questionnaire", so that one test
''' runs through both.
''' </summary>
Friend Class ControllerJobs
    Friend ReadOnly Connect As Func(Of OleDb.OleDbConnection)
    Friend ReadOnly UserDataSet As Func(Of String, DataSet)
    Friend ReadOnly WriteBack As Action(Of DataSet)
    Friend ReadOnly GetRowDataBySqlAsString As Func(Of String, String, String)
    Friend ReadOnly SaveRowDataBySql As Func(Of String, String, Boolean, String)
    Friend ReadOnly SaveDataSetBySql As Func(Of String, String, Boolean, String)

    Friend Sub New(Kind As String)
        If Kind = "Common" Then
            Dim Controller As New CommonDataController
            Connect = AddressOf CommonDataController.GetAdoConnection
            UserDataSet = Function(Source) Controller.UserDataSet(Source)
            WriteBack = Sub(Data) Controller.UserDataSet = Data
            GetRowDataBySqlAsString = AddressOf Controller.GetRowDataBySqlAsString
            SaveRowDataBySql = AddressOf Controller.SaveRowDataBySql
            SaveDataSetBySql = AddressOf Controller.SaveDataSetBySql
        Else
            Dim Controller As New QuestionnaireDataController
            Connect = AddressOf QuestionnaireDataController.GetAdoConnection
            UserDataSet = Function(Source) Controller.UserDataSet(Source)
            WriteBack = Sub(Data) Controller.UserDataSet = Data
            GetRowDataBySqlAsString = AddressOf Controller.GetRowDataBySqlAsString
            SaveRowDataBySql = AddressOf Controller.SaveRowDataBySql
            SaveDataSetBySql = AddressOf Controller.SaveDataSetBySql
        End If
    End Sub

    ''' <summary>
    ''' SaveRowDataBySql or SaveDataSetBySql, by name.
    ''' </summary>
    Friend Function Save(Method As String, Sql As String, Data As String, AddIfNotExists As Boolean) As String
        Return If(Method = "SaveRowDataBySql", SaveRowDataBySql, SaveDataSetBySql)(Sql, Data, AddIfNotExists)
    End Function
End Class
