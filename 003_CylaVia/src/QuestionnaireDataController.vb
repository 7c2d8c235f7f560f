' Reads and writes questionnaire data in an OLE DB database named by the "QuestionnaireConnData"
' connection string. All access goes through one connection per thread, which GetAdoConnection
' creates, replaces when the configured string changes, and opens. GetDataSetBySql and the two
' save methods close that connection when they finish, while the UserDataSet property leaves it
' open. UserDataSet loads a table or query into a data set held by the instance, and on assignment
' writes that data set's changes back through the same command text. GetRowDataBySqlAsString and
' the save methods share one text format: a tab-separated header line of field names, then value
' lines joined by CR LF, with line breaks and tabs inside text escaped between vertical tabs.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Data

Public Class QuestionnaireDataController

    ''' <summary>
    ''' Each Get call that loads fills a new data set. The last command text is kept so that Set
    ''' can write to the same source.
    ''' </summary>
    Private _UserDataSet As DataSet = New DataSet()
    ''' <summary>
    ''' Holds the SQL of the last successful Get. It is Nothing until a Get is given a table or
    ''' query, and it is reset to Nothing when a fill fails, which makes Set do nothing.
    ''' </summary>
    Private _UserDataSetcmdText As String = Nothing
    ''' <summary>
    ''' One connection is shared by every instance and every shared caller on the same thread, so
    ''' callers on other threads never close or use it under each other. Methods that close it
    ''' affect all of its callers on that thread.
    ''' </summary>
    <ThreadStatic> Private Shared AdoConnection As OleDbConnection = Nothing

    ''' <summary>
    ''' Returns this thread's shared connection already opened, or Nothing when creating or opening
    ''' it throws. The connection string is read from configuration on every call, so a change to
    ''' the configuration takes effect at the next call.
    ''' </summary>
    Public Shared Function GetAdoConnection() As OleDbConnection
        ' ToString of the settings entry yields its connection string. This lookup sits outside
        ' the Try, so a missing entry raises to the caller instead of returning Nothing.
        Dim MyConnString As String = ConfigurationManager.ConnectionStrings("QuestionnaireConnData").ToString()
        Try

            If AdoConnection Is Nothing Then
                AdoConnection = New OleDbConnection(MyConnString)
            Else
                ' The shared connection is closed and replaced when the configured string
                ' changes. The comparison ignores case.
                If Not AdoConnection.ConnectionString.Equals(MyConnString, StringComparison.InvariantCultureIgnoreCase) Then
                    AdoConnection.Close()
                    AdoConnection = New OleDbConnection(MyConnString)
                End If
            End If
            ' Covers both a new object and one closed earlier by CloseAdoConnection or a data
            ' method. An open connection is returned as it is.
            If AdoConnection.State = ConnectionState.Closed Then
                AdoConnection.Open()
            End If
        Catch ex As Exception
            ' After a failed Open the shared field still holds the closed object, so the next call
            ' tries to open it again.
            Return Nothing
        End Try
        Return AdoConnection
    End Function

    ''' <summary>
    ''' Closes this thread's shared connection unless it is already closed. The object is kept for
    ''' reuse.
    ''' </summary>
    Public Shared Sub CloseAdoConnection()
        If AdoConnection IsNot Nothing Then
            ' Only the Closed state is skipped. Any other state, such as Open or Broken, leads to
            ' Close.
            Select Case AdoConnection.State
                Case ConnectionState.Closed
                Case Else
                    AdoConnection.Close()
            End Select
        End If

    End Sub


    ''' <summary>
    ''' The argument decides what is loaded: text that contains a space is run as SQL unchanged, and
    ''' anything else is taken as a table name. For example "Answers" becomes Select * From
    ''' [Answers], while "Select Id From Answers" runs as given. With no argument the last command
    ''' text is loaded again.
    ''' </summary>
    Public Property UserDataSet(Optional ByVal TablenameOrSql As String = Nothing) As DataSet
        Get
            If TablenameOrSql IsNot Nothing Then
                ' InStr returns the 1-based position of the space, and any nonzero position counts
                ' as True. A table name such as "My Table" is therefore run as SQL and is not
                ' bracketed.
                If InStr(TablenameOrSql, " ") Then
                    _UserDataSetcmdText = TablenameOrSql
                Else
                    _UserDataSetcmdText = String.Format("Select * From [{0}]", TablenameOrSql)
                End If
            Else

            End If

            If _UserDataSetcmdText IsNot Nothing Then
                ' GetAdoConnection leaves the connection open, and Fill keeps an open connection
                ' open, so after this Get the thread's connection stays open until another method
                ' closes it. If no connection could be opened, the adapter gets Nothing and Fill
                ' fails into the Catch.
                Dim DataAdapter As OleDbDataAdapter = New OleDbDataAdapter(_UserDataSetcmdText, GetAdoConnection)
                Try
                    ' A fresh data set keeps the new fill from duplicating rows or merging into
                    ' the previous query's tables.
                    If _UserDataSet.Tables.Count <> 0 Then
                        _UserDataSet.Clear()
                        _UserDataSet = New DataSet()
                    End If
                    Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(DataAdapter)

                    DataAdapter.Fill(_UserDataSet)
                    DataAdapter.Dispose()
                    Return _UserDataSet
                Catch ex As Exception
                    ' With the command text cleared, a following Set does nothing and a Get
                    ' without an argument returns Nothing until a new table or query is given.
                    _UserDataSetcmdText = Nothing
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Get
        Set(value As DataSet)
            ' The index argument is not read here. The target is the command text of the last
            ' successful Get, and the rows written are those of the data set that Get stored, so
            ' callers edit the returned data set and then assign it.
            If _UserDataSetcmdText IsNot Nothing Then
                Dim DataAdapter As New OleDbDataAdapter(_UserDataSetcmdText, GetAdoConnection)

                ' The builder derives insert, update and delete commands from the select text, and
                ' it needs a key or unique column in that select to build updates and deletes.
                ' Bracket quoting lets names with spaces or reserved words through.
                Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(DataAdapter)
                cb.QuotePrefix = "["
                cb.QuoteSuffix = "]"

                ' The handler is attached before Update so that each inserted row gets its
                ' generated key written back during the update.
                AddHandler DataAdapter.RowUpdated, AddressOf OnRowUpdated
                ' Only the first table of the stored data set is written. Rows are sent according
                ' to their row state, so unchanged rows are skipped.
                DataAdapter.Update(_UserDataSet, _UserDataSet.Tables(0).TableName)
                DataAdapter.Dispose()
            End If
        End Set
    End Property

    Private Sub OnRowUpdated(sender As Object, e As OleDb.OleDbRowUpdatedEventArgs)

        If e.StatementType = StatementType.Insert Then
            ' Retrieve the Autonumber value and store it in the  
            ' Id column in the DataRow.  

            Dim cmdNewID As New OleDbCommand("SELECT @@IDENTITY", GetAdoConnection())

            ' Writing the key into the row keeps the in-memory row matched to its database record,
            ' so later updates of that row target it.
            e.Row.Item("Id") = CInt(cmdNewID.ExecuteScalar())
        End If
    End Sub

    ''' <summary>
    ''' Runs Sql and returns its rows as text: the first line holds the field names, and each
    ''' further line holds one row's values in the same order. FieldNames chooses and orders the
    ''' columns as a tab-separated list, and an empty string takes all columns. The result is
    ''' Nothing when the query fails, when it returns no rows, or when anything inside fails,
    ''' including a FieldNames of Nothing.
    ''' </summary>
    Friend Function GetRowDataBySqlAsString(ByVal Sql As String, ByVal FieldNames As String) As String
        Dim Data As String = Nothing

        Dim DS As DataSet = GetDataSetBySql(Sql)

        If DS IsNot Nothing Then
            Try
                Dim Dt As DataTable = DS.Tables(0)
                ' With no rows, Data stays Nothing, so the caller gets no header line either.
                If Dt.Rows.Count <> 0 Then
                    If FieldNames.Length = 0 Then ' Build Datanames
                        For i As Integer = 0 To Dt.Columns.Count - 1
                            FieldNames &= vbTab & Dt.Columns(i).Caption
                        Next
                        ' Example: columns Id and Name build TAB Id TAB Name, and Mid from
                        ' position 2 drops the leading tab to leave Id TAB Name.
                        FieldNames = Mid(FieldNames, 2)

                    End If

                    Data = ""
                    For Rowindex As Integer = 0 To Dt.Rows.Count - 1
                        Dim RowData As String = ""
                        If FieldNames.Length <> 0 Then
                            Dim FieldList As String() = Split(FieldNames, vbTab)
                            For i As Integer = 0 To FieldList.Length - 1
                                ' Columns are looked up by name. The built header uses captions,
                                ' which a fill sets equal to the column names.
                                Dim FieldType As Type = Dt.Columns(FieldList(i)).DataType
                                If FieldType = Type.GetType("System.Boolean") AndAlso Not IsDBNull(Dt.Rows(Rowindex)(FieldList(i))) Then
                                    ' Booleans are written as numbers: True gives -1 and False
                                    ' gives 0. A null one is written empty.
                                    RowData &= vbTab & CInt(Dt.Rows(Rowindex)(FieldList(i)))
                                ElseIf FieldType = Type.GetType("System.String") Then
                                    ' Line breaks and tabs are written between vertical-tab
                                    ' markers, as the save side reads them, so the line and field
                                    ' format holds.
                                    Dim TextValue As String = Dt.Rows(Rowindex)(FieldList(i)).ToString
                                    ' Example: the text a, CR, LF, b is written as a, VT CR VT, VT
                                    ' LF VT, b. A null text gives an empty value, which the save
                                    ' methods turn back into a null.
                                    TextValue = Replace(TextValue, vbCr, vbVerticalTab & "CR" & vbVerticalTab)
                                    TextValue = Replace(TextValue, vbLf, vbVerticalTab & "LF" & vbVerticalTab)
                                    TextValue = Replace(TextValue, vbTab, vbVerticalTab & "TAB" & vbVerticalTab)
                                    RowData &= vbTab & TextValue
                                Else
                                    ' Other types go through Visual Basic's default string
                                    ' conversion, and a null gives an empty value.
                                    RowData &= vbTab & Dt.Rows(Rowindex)(FieldList(i))
                                End If
                            Next
                        Else
                            For i As Integer = 0 To Dt.Columns.Count - 1
                                RowData &= vbTab & Dt.Rows(Rowindex).Item(i)
                            Next
                        End If
                        ' Each row starts with a tab that Mid removes, and the row then follows a
                        ' CR LF. Columns Id and Name with rows 1,a and 2,b therefore give Id TAB
                        ' Name CRLF 1 TAB a CRLF 2 TAB b, with no trailing line break.
                        Data &= vbCrLf & Mid(RowData, 2)
                    Next
                    Data = FieldNames & Data
                End If
            Catch ex As Exception
                ' A field name that is not in the result, or any other failure, gives Nothing.
                Data = Nothing
            End Try
        End If
        Return Data
    End Function

    ''' <summary>
    ''' Fills a new data set from Sql on the thread's shared connection and returns it. It returns
    ''' Nothing if no connection can be had or the fill fails. A successful fill closes the
    ''' connection for every user on this thread, while a failure leaves it as it was.
    ''' </summary>
    Friend Function GetDataSetBySql(ByVal Sql As String) As DataSet


        Dim Dbase As OleDbConnection = GetAdoConnection()
        If Dbase IsNot Nothing Then
            Try
                If Dbase.State = ConnectionState.Closed Then Dbase.Open()

                Dim Da As New OleDbDataAdapter(Sql, Dbase)
                Dim Ds As New DataSet
                Da.Fill(Ds)

                Da.Dispose()

                Dbase.Close()

                Return Ds
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes one row given in the format of GetRowDataBySqlAsString: Data's first line names the
    ''' fields and its second line holds their values, and further lines are not read. Sql selects
    ''' the row to change, and only the first result row is edited. With no result row,
    ''' AddIfNotExists True builds a new row, while False writes nothing. Returns the row's id as
    ''' text, or "0" when nothing was written.
    ''' </summary>
    Friend Function SaveRowDataBySql(ByVal Sql As String, ByVal Data As String, ByVal AddIfNotExists As Boolean) As String
        Dim RowId As String = "0"
        Dim HtmlError As String = ""
        Dim AddNewRow As Boolean = False
        Dim Dbase As OleDbConnection = GetAdoConnection()

        If Dbase IsNot Nothing Then
            Try
                If Dbase.State = ConnectionState.Closed Then Dbase.Open()

                Dim DataAdapter As OleDbDataAdapter
                Dim Ds As DataSet
                Dim Dt As DataTable
                Dim SqlCommand As OleDbCommand
                Dim DRow As DataRow = Nothing
                SqlCommand = Dbase.CreateCommand()
                SqlCommand.CommandText = Sql
                DataAdapter = New OleDbDataAdapter(SqlCommand)
                Ds = New DataSet
                DataAdapter.Fill(Ds)
                ' The filled table carries the select's columns and their types, which decide
                ' below how each text value is converted.
                Dt = Ds.Tables(0)

                If Dt.Rows.Count <> 0 Then
                    DRow = Dt.Rows(0)
                Else
                    If AddIfNotExists = True Then
                        DRow = Dt.NewRow
                        AddNewRow = True
                    End If
                End If
                If DRow IsNot Nothing Then
                    Dim InfoRows As String() = Split(Data, vbCrLf)
                    Dim FieldNames As String() = Split(InfoRows(0), vbTab)
                    ' A Data without a CR LF has no second line, so this index fails into the
                    ' Catch. The same happens for a value line with fewer values than names.
                    Dim FieldData As String() = Split(InfoRows(1), vbTab)
                    With DRow
                        .BeginEdit()
                        For i As Integer = 0 To FieldNames.Length - 1
                            ' A name that is not among the select's columns gives Nothing here and
                            ' fails into the Catch. The row is then never sent, so the database
                            ' stays unchanged.
                            Dim DataType As Type = Dt.Columns(FieldNames(i)).DataType
                            If DataType = Type.GetType("System.Boolean") Then
                                If FieldData(i).Length <> 0 Then
                                    ' CBool accepts numbers and the words True and False: -1 or 1
                                    ' gives True and 0 gives False, which matches what the read
                                    ' side writes.
                                    .item(FieldNames(i)) = CBool(FieldData(i))
                                Else
                                    .item(FieldNames(i)) = DBNull.Value
                                End If
                            Else
                                If DataType = Type.GetType("System.Int32") Then
                                    If FieldData(i).Length <> 0 Then
                                        ' Val reads the leading number and stops at the first
                                        ' character it cannot use, so "12abc" stores 12.
                                        .item(FieldNames(i)) = Val(FieldData(i))
                                    Else
                                        .item(FieldNames(i)) = DBNull.Value
                                    End If
                                Else
                                    If DataType = Type.GetType("System.DateTime") Then
                                        If FieldData(i).Length <> 0 Then
                                            ' Dates travel as OLE Automation numbers: the whole
                                            ' part counts days and the fraction gives the time of
                                            ' day, so a fraction of .5 is noon.
                                            .item(FieldNames(i)) = Date.FromOADate(Val(FieldData(i)))
                                        Else
                                            .item(FieldNames(i)) = DBNull.Value
                                        End If
                                    Else
                                        If DataType = Type.GetType("System.Decimal") Then
                                            If FieldData(i).Length <> 0 Then
                                                ' The text is handed to the row, and the column
                                                ' converts it to Decimal.
                                                .item(FieldNames(i)) = FieldData(i)
                                            Else
                                                .item(FieldNames(i)) = DBNull.Value
                                            End If
                                        Else
                                            If DataType = Type.GetType("System.String") Then
                                                If FieldData(i).Length <> 0 Then
                                                    Dim TextValue As String = FieldData(i)
                                                    ' Undoes the read side's escaping. An empty value
                                                    ' becomes a null instead, so an empty text is never
                                                    ' stored as an empty string.
                                                    TextValue = Replace(TextValue, vbVerticalTab & "CR" & vbVerticalTab, vbCr)
                                                    TextValue = Replace(TextValue, vbVerticalTab & "LF" & vbVerticalTab, vbLf)
                                                    TextValue = Replace(TextValue, vbVerticalTab & "TAB" & vbVerticalTab, vbTab)
                                                    .item(FieldNames(i)) = TextValue
                                                Else
                                                    .item(FieldNames(i)) = DBNull.Value
                                                End If

                                            Else
                                                If FieldData(i).Length <> 0 Then
                                                    .item(FieldNames(i)) = FieldData(i)
                                                Else
                                                    .item(FieldNames(i)) = DBNull.Value
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        Next
                        .EndEdit()

                    End With
                    If AddNewRow Then
                        ' Adding the row after editing gives it the Added state, so Update inserts
                        ' it. An edited existing row is in the Modified state and gets an update.
                        Dt.Rows.Add(DRow)
                    End If


                    '--- Update Database Table
                    Dim SQLcb As New OleDbCommandBuilder(DataAdapter)
                    SQLcb.QuotePrefix = "["
                    SQLcb.QuoteSuffix = "]"

                    ' Generating the update command now makes a select without a key or unique
                    ' column fail here, inside the Try, before any row is sent.
                    SQLcb.GetUpdateCommand()


                    ' Only changed rows are passed, which here is at most the one edited or added
                    ' row.
                    Dim ChangedRows As DataTable = Dt.GetChanges()
                    DataAdapter.Update(ChangedRows)

                    If AddNewRow Then
                        ' Retrieve the Autonumber value of the new row.

                        SqlCommand.CommandText = "SELECT @@IDENTITY"
                        ' Runs on the same connection right after the insert, because @@IDENTITY
                        ' gives that connection's last autonumber.
                        RowId = SqlCommand.ExecuteScalar()
                    Else
                        ' For an existing row the first selected column is taken as its id, so Sql
                        ' should select the key first.
                        RowId = DRow.Item(0).ToString
                    End If

                End If
            Catch ex As Exception
                ' Any failure leaves RowId at "0", and that is what the caller receives.
                HtmlError &= "#1:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
            End Try
        Else
            HtmlError &= "#0:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
        End If
        ' The shared connection is closed on every path, whether the save succeeded or failed.
        If Dbase IsNot Nothing Then Dbase.Close()


        Return RowId
    End Function


    ''' <summary>
    ''' Does the same work as SaveRowDataBySql step for step, with the same Data format and return
    ''' value. Only the first result row and the first value line of Data are written. A new row is
    ''' added when none is found and AddIfNotExists is True, and "0" is returned on failure.
    ''' </summary>
    Friend Function SaveDataSetBySql(ByVal Sql As String, ByVal Data As String, ByVal AddIfNotExists As Boolean) As String
        Dim RowId As String = "0"
        Dim HtmlError As String = ""
        Dim AddNewRow As Boolean = False
        Dim Dbase As OleDbConnection = GetAdoConnection()
        

        If Dbase IsNot Nothing Then
            Try
                If Dbase.State = ConnectionState.Closed Then Dbase.Open()

                Dim DataAdapter As OleDbDataAdapter
                Dim Ds As DataSet
                Dim Dt As DataTable
                Dim SqlCommand As OleDbCommand
                Dim DRow As DataRow = Nothing
                SqlCommand = Dbase.CreateCommand()
                SqlCommand.CommandText = Sql
                DataAdapter = New OleDbDataAdapter(SqlCommand)
                Ds = New DataSet
                DataAdapter.Fill(Ds)
                Dt = Ds.Tables(0)

                If Dt.Rows.Count <> 0 Then
                    DRow = Dt.Rows(0)
                Else
                    If AddIfNotExists = True Then
                        DRow = Dt.NewRow
                        AddNewRow = True
                    End If
                End If
                If DRow IsNot Nothing Then
                    Dim InfoRows As String() = Split(Data, vbCrLf)
                    Dim FieldNames As String() = Split(InfoRows(0), vbTab)
                    ' As in SaveRowDataBySql, lines after the second are not read.
                    Dim FieldData As String() = Split(InfoRows(1), vbTab)
                    With DRow
                        .BeginEdit()
                        For i As Integer = 0 To FieldNames.Length - 1
                            Dim DataType As Type = Dt.Columns(FieldNames(i)).DataType
                            If DataType = Type.GetType("System.Boolean") Then
                                If FieldData(i).Length <> 0 Then
                                    .item(FieldNames(i)) = CBool(FieldData(i))
                                Else
                                    .item(FieldNames(i)) = DBNull.Value
                                End If
                            Else
                                If DataType = Type.GetType("System.Int32") Then
                                    If FieldData(i).Length <> 0 Then
                                        .item(FieldNames(i)) = Val(FieldData(i))
                                    Else
                                        .item(FieldNames(i)) = DBNull.Value
                                    End If
                                Else
                                    If DataType = Type.GetType("System.DateTime") Then
                                        If FieldData(i).Length <> 0 Then
                                            .item(FieldNames(i)) = Date.FromOADate(Val(FieldData(i)))
                                        Else
                                            .item(FieldNames(i)) = DBNull.Value
                                        End If
                                    Else
                                        If DataType = Type.GetType("System.Decimal") Then
                                            If FieldData(i).Length <> 0 Then
                                                .item(FieldNames(i)) = FieldData(i)
                                            Else
                                                .item(FieldNames(i)) = DBNull.Value
                                            End If
                                        Else
                                            If DataType = Type.GetType("System.String") Then
                                                If FieldData(i).Length <> 0 Then
                                                    Dim TextValue As String = FieldData(i)
                                                    TextValue = Replace(TextValue, vbVerticalTab & "CR" & vbVerticalTab, vbCr)
                                                    TextValue = Replace(TextValue, vbVerticalTab & "LF" & vbVerticalTab, vbLf)
                                                    TextValue = Replace(TextValue, vbVerticalTab & "TAB" & vbVerticalTab, vbTab)
                                                    .item(FieldNames(i)) = TextValue
                                                Else
                                                    .item(FieldNames(i)) = DBNull.Value
                                                End If

                                            Else
                                                If FieldData(i).Length <> 0 Then
                                                    .item(FieldNames(i)) = FieldData(i)
                                                Else
                                                    .item(FieldNames(i)) = DBNull.Value
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        Next
                        .EndEdit()

                    End With
                    If AddNewRow Then
                        Dt.Rows.Add(DRow)
                    End If


                    '--- Update Database Table
                    Dim SQLcb As New OleDbCommandBuilder(DataAdapter)
                    SQLcb.QuotePrefix = "["
                    SQLcb.QuoteSuffix = "]"

                    SQLcb.GetUpdateCommand()


                    Dim ChangedRows As DataTable = Dt.GetChanges()
                    ' Update sends the single changed row, inserting or updating it according to
                    ' its row state.
                    DataAdapter.Update(ChangedRows)

                    If AddNewRow Then
                        ' Retrieve the Autonumber value of the new row.

                        SqlCommand.CommandText = "SELECT @@IDENTITY"
                        ' The new autonumber is read on the same connection as the insert.
                        RowId = SqlCommand.ExecuteScalar()
                    Else
                        RowId = DRow.Item(0).ToString
                    End If

                End If
            Catch ex As Exception
                HtmlError &= "#1:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
            End Try
        Else
            HtmlError &= "#0:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
        End If
        ' Closed on every path, which also closes the connection for other users on this thread.
        If Dbase IsNot Nothing Then Dbase.Close()


        Return RowId
    End Function

End Class
