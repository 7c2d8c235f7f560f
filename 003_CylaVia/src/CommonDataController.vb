''' <summary>
''' Reads and writes rows of an OLE DB database named by the "CommonConnData" connection string,
''' exchanging them as text in which fields are separated by tabs and lines by CRLF, with a first
''' line of field names. Every data method gets its connection from GetAdoConnection, which keeps
''' one per thread; GetDataSetBySql and both save methods close it when they finish, and the next
''' GetAdoConnection call reopens it. GetRowDataBySqlAsString turns a query result into that text,
''' and the two save methods parse it back onto the first row a query returns, or onto a new row,
''' then write it through a command builder. The UserDataSet property keeps a query and its last
''' filled DataSet for each instance: reading it fills the set, assigning it writes changes back,
''' and OnRowUpdated handles each written row. Failures are caught and come back as Nothing or "0",
''' not as exceptions.
''' </summary>
Public Class CommonDataController
    <ThreadStatic> Private Shared AdoConnection As OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' One connection is shared by all instances and callers on the same thread, so callers on
    ''' other threads never close or use it under each other. It is rebuilt, and the old one
    ''' closed, only when the configured string differs, ignoring case. Any failure, including a
    ''' missing "CommonConnData" entry, returns Nothing.
    ''' </summary>
    Friend Shared Function GetAdoConnection() As OleDb.OleDbConnection
        Try
            ' A missing entry makes the indexer give Nothing, so ToString throws and the outer
            ' Catch leads to the final Return Nothing.
            Dim connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("CommonConnData").ToString()

            Try
                If AdoConnection Is Nothing Then
                    AdoConnection = New System.Data.OleDb.OleDbConnection(connStr)
                Else
                    If Not AdoConnection.ConnectionString.Equals(connStr, StringComparison.InvariantCultureIgnoreCase) Then
                        AdoConnection.Close()
                        AdoConnection = New System.Data.OleDb.OleDbConnection(connStr)
                    End If
                End If

                ' Only the Closed state is reopened, which covers a connection closed by
                ' CloseAdoConnection or by a data method; the same object is reused rather than
                ' rebuilt.
                If AdoConnection.State = ConnectionState.Closed Then
                    AdoConnection.Open()
                End If
                Return AdoConnection
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Closes this thread's connection but keeps the object, so the next GetAdoConnection reopens
    ''' it without rebuilding; with no connection yet on this thread it does nothing.
    ''' </summary>
    Public Shared Sub CloseAdoConnection()
        If AdoConnection Is Nothing Then
            Return
        End If
        ' ConnectionState.Closed is 0, so this Boolean test is True for every other state, such as
        ' Open.
        If AdoConnection.State Then
            AdoConnection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Holds the DataSet from the last successful read of UserDataSet; the setter writes its first
    ''' table back.
    ''' </summary>
    Private _UserDataSet As New DataSet
    ''' <summary>
    ''' Set by the UserDataSet getter and cleared when a fill fails; the setter writes nothing while
    ''' it is Nothing.
    ''' </summary>
    Private _UserDataSetcmdText As String = Nothing
    Public ReadOnly Property UserDataSetcmdText() As String
        Get
            Return _UserDataSetcmdText
        End Get
    End Property
    ''' <summary>
    ''' Reading with an argument sets the query; reading without one reruns the last query.
    ''' Assigning ignores the given value and writes the DataSet last returned by the getter, so
    ''' callers must edit that object and not a copy.
    ''' </summary>
    Public Property UserDataSet(Optional ByVal TablenameOrSql As String = Nothing) As DataSet
        Get
            If TablenameOrSql IsNot Nothing Then
                ' InStr gives the position of the first space, or 0, so any space marks the text
                ' as SQL. For example, "Users" becomes "Select * From [Users]" while "select Id
                ' from Users" is kept as it is.
                If InStr(TablenameOrSql, " ") Then
                    _UserDataSetcmdText = TablenameOrSql
                Else
                    _UserDataSetcmdText = String.Format("Select * From [{0}]", TablenameOrSql)
                End If
            Else
            End If


            ' With no argument and no earlier successful read, no query runs and Nothing is
            ' returned.
            If _UserDataSetcmdText IsNot Nothing Then
                Dim cnn As OleDb.OleDbConnection = GetAdoConnection()
                Dim oleDbDataAdapter = New OleDb.OleDbDataAdapter(_UserDataSetcmdText, GetAdoConnection())
                Try
                    ' A filled set is replaced rather than refilled, so a DataSet returned by an
                    ' earlier read loses its rows, and later assignments write the new set.
                    If _UserDataSet.Tables.Count Then
                        _UserDataSet.Clear()
                        _UserDataSet = New DataSet
                    End If
                    Dim oleDbCommandBuilder = New System.Data.OleDb.OleDbCommandBuilder(oleDbDataAdapter)
                    ' Fill names the table "Table", and the setter passes that name to Update,
                    ' which maps it back to the query's source by default.
                    oleDbDataAdapter.Fill(_UserDataSet)
                    oleDbDataAdapter.Dispose()
                    Return _UserDataSet
                Catch ex As Exception
                    ' Clearing the text here means a later assignment writes nothing and a read
                    ' without an argument returns Nothing.
                    _UserDataSetcmdText = Nothing
                    Return Nothing
                Finally
                End Try
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As DataSet)
            ' A new adapter on the saved query lets the command builder derive insert, update and
            ' delete statements from that select. The brackets quote names that contain spaces.
            ' The set must have a table, so a successful read has to come first.
            If _UserDataSetcmdText IsNot Nothing Then
                Dim oleDbDataAdapter = New OleDb.OleDbDataAdapter(_UserDataSetcmdText, GetAdoConnection())
                Dim oleDbCommandBuilder As New OleDb.OleDbCommandBuilder(oleDbDataAdapter)
                oleDbCommandBuilder.QuotePrefix = "["
                oleDbCommandBuilder.QuoteSuffix = "]"
                ' The handler runs once for each row the Update writes, just after that row's
                ' statement.
                AddHandler oleDbDataAdapter.RowUpdated, AddressOf OnRowUpdated
                oleDbDataAdapter.Update(_UserDataSet, _UserDataSet.Tables(0).TableName)
                oleDbDataAdapter.Dispose()
            End If
        End Set
    End Property
    Private Sub OnRowUpdated(ByVal sender As Object, ByVal e As OleDb.OleDbRowUpdatedEventArgs)
        If e.StatementType = StatementType.Insert Then
            ' Retrieve the autonumber and store it in the ID column.
            Dim cmdNewId As New OleDb.OleDbCommand("SELECT @@IDENTITY", GetAdoConnection())
            e.Row("Id") = CInt(cmdNewId.ExecuteScalar)
        ElseIf e.StatementType = StatementType.Update Then
            If e.RecordsAffected = 0 Then
                ' The old data was changed, so report an error.
                e.Row.RowError = "Optimistic Concurrency Violation!"
                e.Status = UpdateStatus.Continue
            End If
        End If
    End Sub


    ''' <summary>
    ''' For example, columns Id and Name with one row (5, "x") give "Id", tab, "Name", CRLF, "5",
    ''' tab, "x". An empty field list means every column; a field list of Nothing, a failed query or
    ''' an unknown name gives Nothing, and a result with no rows also leaves the result Nothing.
    ''' </summary>
    Friend Function GetRowDataBySqlAsString(ByVal Sql As String, ByVal FieldNames As String) As String
        Dim returnStr As String = Nothing

        Dim ds As DataSet = GetDataSetBySql(Sql)
        If ds IsNot Nothing Then
            Try
                Dim dt As DataTable = ds.Tables(0)
                If dt.Rows.Count Then
                    Dim i As Integer

                    ' The empty list is filled from column captions, which equal column names for
                    ' a filled table. For example, columns A and B build tab, "A", tab, "B", and
                    ' Mid drops the leading tab to give "A", tab, "B".
                    If FieldNames.Length Then
                    Else
                        For i = 0 To dt.Columns.Count - 1
                            FieldNames = FieldNames & vbTab & dt.Columns(i).Caption
                        Next
                        FieldNames = Mid(FieldNames, 2)
                    End If

                    returnStr = ""
                    For j = 0 To dt.Rows.Count - 1
                        Dim rowData = ""

                        ' After the step above, FieldNames is empty only when the table has no
                        ' columns, so the per-type encoding below handles every other case.
                        If FieldNames.Length Then
                            Dim fieldList() As String = Split(FieldNames, vbTab)
                            For k = 0 To fieldList.Length - 1
                                ' A name that is not a column raises, and Nothing is returned.
                                Dim dTy As Type = dt.Columns(fieldList(k)).DataType
                                If dTy Is Type.GetType("System.Boolean") AndAlso Not IsDBNull(dt.Rows(j)(fieldList(k))) Then
                                    ' CInt of a Boolean gives -1 for True and 0 for False, so
                                    ' flags go out as "-1" or "0". A null one goes out empty.
                                    rowData = rowData & vbTab & CInt(dt.Rows(j)(fieldList(k)))
                                ElseIf dTy Is Type.GetType("System.String") Then
                                    ' CR, LF and tab go out between vertical-tab marks, as the save
                                    ' side reads them, so they do not break the tab and CRLF framing.
                                    Dim stx As String = dt.Rows(j)(fieldList(k)).ToString
                                    stx = Replace(stx, vbCr, vbVerticalTab & "CR" & vbVerticalTab)
                                    stx = Replace(stx, vbLf, vbVerticalTab & "LF" & vbVerticalTab)
                                    stx = Replace(stx, vbTab, vbVerticalTab & "TAB" & vbVerticalTab)
                                    rowData = rowData & vbTab & stx
                                Else
                                    ' Other types, dates included, go out through the default
                                    ' string conversion of the & operator.
                                    rowData = rowData & vbTab & dt.Rows(j)(fieldList(k))
                                End If
                            Next
                        Else
                            For k = 0 To dt.Columns.Count - 1
                                rowData = rowData & vbTab & dt.Rows(j)(k)
                            Next
                        End If

                        ' Mid drops each row's leading tab, and the CRLF placed before each row
                        ' puts every row after the header line that is added below.
                        returnStr = returnStr & vbCrLf & Mid(rowData, 2)
                    Next
                    returnStr = FieldNames & returnStr
                End If
            Catch ex As Exception
                returnStr = Nothing
            End Try
        Else
        End If

        Return returnStr
    End Function
    ''' <summary>
    ''' The whole result is filled into a new DataSet, one table per result set. Nothing is returned
    ''' when there is no connection or the query fails.
    ''' </summary>
    Friend Function GetDataSetBySql(ByVal Sql As String) As DataSet
        Dim dbCnn As OleDb.OleDbConnection = GetAdoConnection()
        If dbCnn IsNot Nothing Then
            Try
                If dbCnn.State = ConnectionState.Closed Then
                    dbCnn.Open()
                End If

                Dim oleDbDataAdapter = New OleDb.OleDbDataAdapter(Sql, dbCnn)
                Dim ds As DataSet = New DataSet()
                oleDbDataAdapter.Fill(ds)
                oleDbDataAdapter.Dispose()
                ' This closes the shared connection for every holder on this thread. The next
                ' GetAdoConnection call reopens it.
                dbCnn.Close()
                Return ds
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Sql should select the row to change, and only its first result row is used. Data is a header
    ''' line of field names and a line of values, framed as GetRowDataBySqlAsString writes them. The
    ''' result is the new identity for an inserted row, or the first column of the updated row as
    ''' text. It is "0" when no row matches and AddIfNotExists is False, or when any step fails.
    ''' </summary>
    Friend Function SaveRowDataBySql(ByVal Sql As String, ByVal Data As String, ByVal AddIfNotExists As Boolean) As String
        Dim returnVal As String = "0"
        Dim msgStr As String = ""
        Dim addNewRow As Boolean = False
        Dim dbCnn As OleDb.OleDbConnection = GetAdoConnection()
        If dbCnn IsNot Nothing Then
            Try
                If dbCnn.State = ConnectionState.Closed Then
                    dbCnn.Open()
                End If

                Dim oleDbDataAdapter As OleDb.OleDbDataAdapter
                Dim ds As DataSet
                Dim dt As DataTable
                Dim cmd As OleDb.OleDbCommand

                Dim dr As DataRow = Nothing
                cmd = dbCnn.CreateCommand()
                cmd.CommandText = Sql
                oleDbDataAdapter = New OleDb.OleDbDataAdapter(cmd)
                ds = New DataSet()
                oleDbDataAdapter.Fill(ds)
                dt = ds.Tables(0)

                ' Any nonzero count is True, and when the query matches several rows only the
                ' first is edited.
                If dt.Rows.Count Then
                    dr = dt.Rows(0)
                Else
                    If AddIfNotExists Then
                        dr = dt.NewRow()
                        ' addNewRow decides the Add below and whether the identity or the
                        ' first column is returned.
                        addNewRow = True
                    End If
                End If

                If dr IsNot Nothing Then
                    ' Only the first two lines are read; Data with a single line makes index 1
                    ' throw, and the method returns "0".
                    Dim clientDataRows() As String = Split(Data, vbCrLf)
                    Dim fieldNames() As String = Split(clientDataRows(0), vbTab)
                    ' Names and values pair by position, so fewer values than names, or a name
                    ' that is not a column, throws and gives "0".
                    Dim clientDataFields As String() = Split(clientDataRows(1), vbTab)

                    With dr
                        .BeginEdit()
                        For i = 0 To fieldNames.Length - 1
                            Dim dTy As Type = dt.Columns(fieldNames(i)).DataType
                            Dim typeMatches As Boolean = (dTy Is Type.GetType("System.Boolean"))

                            If typeMatches Then
                                ' CBool accepts the "-1" and "0" that the read side writes, as
                                ' well as "True" and "False".
                                If clientDataFields(i).Length Then
                                    dr(fieldNames(i)) = CBool(clientDataFields(i))
                                Else
                                    dr(fieldNames(i)) = DBNull.Value
                                End If
                            Else
                                typeMatches = (dTy Is Type.GetType("System.Int32"))
                                If typeMatches Then
                                    ' Val takes only the leading number, so "12abc" stores 12 and
                                    ' "abc" stores 0.
                                    If clientDataFields(i).Length Then
                                        dr(fieldNames(i)) = Val(clientDataFields(i))
                                    Else
                                        dr(fieldNames(i)) = DBNull.Value
                                    End If
                                Else
                                    typeMatches = (dTy Is Type.GetType("System.DateTime"))
                                    If typeMatches Then
                                        If clientDataFields(i).Length Then
                                            ' Dates arrive as OLE Automation day numbers, whose
                                            ' whole part counts days and whose fraction is the
                                            ' time of day, so a value ending in .5 is noon.
                                            dr(fieldNames(i)) = Date.FromOADate(Val(clientDataFields(i)))
                                        Else
                                            dr(fieldNames(i)) = DBNull.Value
                                        End If
                                    Else
                                        typeMatches = (dTy Is Type.GetType("System.Decimal"))
                                        If typeMatches Then
                                            ' Decimal and other types get the raw text and rely on
                                            ' the column's conversion; empty text stores a null.
                                            ' Unparsable text raises, and the method returns "0".
                                            If clientDataFields(i).Length Then
                                                dr(fieldNames(i)) = clientDataFields(i)
                                            Else
                                                dr(fieldNames(i)) = DBNull.Value
                                            End If
                                        Else
                                            typeMatches = (dTy Is Type.GetType("System.String"))
                                            If typeMatches Then
                                                If clientDataFields(i).Length Then
                                                    Dim stx As String = clientDataFields(i)
                                                    ' Text values arrive with CR, LF and tab encoded
                                                    ' between vertical-tab marks, since raw ones would
                                                    ' break the tab and CRLF framing. For example, "a",
                                                    ' vbVerticalTab, "TAB", vbVerticalTab, "b" becomes
                                                    ' "a", tab, "b".
                                                    stx = Replace(stx, vbVerticalTab & "CR" & vbVerticalTab, vbCr)
                                                    stx = Replace(stx, vbVerticalTab & "LF" & vbVerticalTab, vbLf)
                                                    stx = Replace(stx, vbVerticalTab & "TAB" & vbVerticalTab, vbTab)
                                                    dr(fieldNames(i)) = stx
                                                Else
                                                    dr(fieldNames(i)) = DBNull.Value
                                                End If
                                            Else
                                                If clientDataFields(i).Length Then
                                                    dr(fieldNames(i)) = clientDataFields(i)
                                                Else
                                                    dr(fieldNames(i)) = DBNull.Value
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        .EndEdit()
                    End With

                    ' The row is added only after editing, so GetChanges sees it as Added and the
                    ' builder issues an INSERT, while an existing row is Modified and gets an
                    ' UPDATE.
                    If addNewRow Then
                        dt.Rows.Add(dr)
                    End If

                    Dim oleDbCommandBuilder As New OleDb.OleDbCommandBuilder(oleDbDataAdapter)
                    oleDbCommandBuilder.QuotePrefix = "["
                    oleDbCommandBuilder.QuoteSuffix = "]"

                    ' This makes the builder derive its commands from the select's schema now. It
                    ' throws when the select returns no key or unique column, and the method then
                    ' returns "0", even for an insert.
                    oleDbCommandBuilder.GetUpdateCommand()
                    ' Only the changed row is passed on, so Update sends one statement.
                    Dim dtChanged As DataTable = dt.GetChanges
                    oleDbDataAdapter.Update(dtChanged)

                    If addNewRow Then
                        cmd.CommandText = "SELECT @@IDENTITY"
                        ' The identity is read through cmd, on the same connection that ran the
                        ' insert, and converted to a string on assignment.
                        returnVal = cmd.ExecuteScalar
                    Else
                        ' Whatever column the select lists first is returned, so the select should
                        ' list the key first if callers need the key.
                        returnVal = dr(0).ToString
                    End If
                End If
            Catch ex As Exception
                msgStr = msgStr & "#1:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
            End Try
        Else
            msgStr = msgStr & "#0:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
        End If
        ' This closes the thread's shared connection after success and failure alike; the next
        ' GetAdoConnection call reopens it.
        If dbCnn IsNot Nothing Then
            dbCnn.Close()
        End If

        Return returnVal
    End Function
    ''' <summary>
    ''' Runs the same steps as SaveRowDataBySql with the same result: only the first row the query
    ''' returns, or one new row, is changed, and only the first line of values after the header is
    ''' applied.
    ''' </summary>
    Friend Function SaveDataSetBySql(ByVal Sql As String, ByVal Data As String, ByVal AddIfNotExists As Boolean) As String
        Dim returnVal As String = "0"
        Dim msgStr As String = ""
        Dim addNewRow As Boolean = False
        Dim dbCnn As OleDb.OleDbConnection = GetAdoConnection()
        If dbCnn IsNot Nothing Then
            Try
                If dbCnn.State = ConnectionState.Closed Then
                    dbCnn.Open()
                End If

                Dim oleDbDataAdapter As OleDb.OleDbDataAdapter
                Dim ds As DataSet
                Dim dt As DataTable
                Dim cmd As OleDb.OleDbCommand

                Dim dr As DataRow = Nothing
                cmd = dbCnn.CreateCommand()
                cmd.CommandText = Sql
                oleDbDataAdapter = New OleDb.OleDbDataAdapter(cmd)
                ds = New DataSet()
                oleDbDataAdapter.Fill(ds)
                dt = ds.Tables(0)

                If dt.Rows.Count Then
                    dr = dt.Rows(0)
                Else
                    If AddIfNotExists Then
                        dr = dt.NewRow()
                        addNewRow = True
                    End If
                End If

                If dr IsNot Nothing Then
                    ' As in SaveRowDataBySql, lines after the second are ignored, and a missing
                    ' second line throws and returns "0".
                    Dim clientDataRows() As String = Split(Data, vbCrLf)
                    Dim fieldNames() As String = Split(clientDataRows(0), vbTab)
                    Dim clientDataFields As String() = Split(clientDataRows(1), vbTab)

                    With dr
                        .BeginEdit()
                        For i = 0 To fieldNames.Length - 1
                            Dim dTy As Type = dt.Columns(fieldNames(i)).DataType
                            Dim typeMatches As Boolean = (dTy Is Type.GetType("System.Boolean"))

                            If typeMatches Then
                                If clientDataFields(i).Length Then
                                    dr(fieldNames(i)) = CBool(clientDataFields(i))
                                Else
                                    dr(fieldNames(i)) = DBNull.Value
                                End If
                            Else
                                typeMatches = (dTy Is Type.GetType("System.Int32"))
                                If typeMatches Then
                                    If clientDataFields(i).Length Then
                                        dr(fieldNames(i)) = Val(clientDataFields(i))
                                    Else
                                        dr(fieldNames(i)) = DBNull.Value
                                    End If
                                Else
                                    typeMatches = (dTy Is Type.GetType("System.DateTime"))
                                    If typeMatches Then
                                        If clientDataFields(i).Length Then
                                            ' Val of "45000.25", for example, gives day 45000 at 6
                                            ' a.m., since a quarter of a day is six hours.
                                            dr(fieldNames(i)) = Date.FromOADate(Val(clientDataFields(i)))
                                        Else
                                            dr(fieldNames(i)) = DBNull.Value
                                        End If
                                    Else
                                        typeMatches = (dTy Is Type.GetType("System.Decimal"))
                                        If typeMatches Then
                                            If clientDataFields(i).Length Then
                                                dr(fieldNames(i)) = clientDataFields(i)
                                            Else
                                                dr(fieldNames(i)) = DBNull.Value
                                            End If
                                        Else
                                            typeMatches = (dTy Is Type.GetType("System.String"))
                                            If typeMatches Then
                                                If clientDataFields(i).Length Then
                                                    Dim stx As String = clientDataFields(i)
                                                    stx = Replace(stx, vbVerticalTab & "CR" & vbVerticalTab, vbCr)
                                                    stx = Replace(stx, vbVerticalTab & "LF" & vbVerticalTab, vbLf)
                                                    stx = Replace(stx, vbVerticalTab & "TAB" & vbVerticalTab, vbTab)
                                                    dr(fieldNames(i)) = stx
                                                Else
                                                    dr(fieldNames(i)) = DBNull.Value
                                                End If
                                            Else
                                                If clientDataFields(i).Length Then
                                                    dr(fieldNames(i)) = clientDataFields(i)
                                                Else
                                                    dr(fieldNames(i)) = DBNull.Value
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        .EndEdit()
                    End With

                    If addNewRow Then
                        dt.Rows.Add(dr)
                    End If

                    Dim oleDbCommandBuilder As New OleDb.OleDbCommandBuilder(oleDbDataAdapter)
                    oleDbCommandBuilder.QuotePrefix = "["
                    oleDbCommandBuilder.QuoteSuffix = "]"

                    ' Without a key or unique column in the select, this throws and the method
                    ' returns "0".
                    oleDbCommandBuilder.GetUpdateCommand()
                    Dim dtChanged As DataTable = dt.GetChanges
                    oleDbDataAdapter.Update(dtChanged)

                    If addNewRow Then
                        cmd.CommandText = "SELECT @@IDENTITY"
                        ' The identity comes from the insert just run on this connection.
                        returnVal = cmd.ExecuteScalar
                    Else
                        returnVal = dr(0).ToString
                    End If
                End If
            Catch ex As Exception
                msgStr = msgStr & "#1:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
            End Try
        Else
            msgStr = msgStr & "#0:" & Err.Number & "<br>" & Err.Description & "<br>" & vbCrLf
        End If
        ' Closing here ends use of the thread's shared connection for every holder until
        ' GetAdoConnection reopens it.
        If dbCnn IsNot Nothing Then
            dbCnn.Close()
        End If

        Return returnVal
    End Function
End Class
