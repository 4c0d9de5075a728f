' Reads SQL Server data for the rest of the program: whole tables, single rows and fields, row
' counts, column and key names, and database, table and view lists. It also builds INSERT or
' UPDATE text from a pair of DataRows, and lists objects whose module definition is NULL. Most
' helpers fill a DataSet or DataTable through a SqlDataAdapter on a connection the caller passes
' in. SqlGetDataTable and SQLGetInsertUpdateCommand open their own connection through SQLConnect.
' Failures are handled differently: many helpers show a MsgBox and return an empty or Nothing
' result, while SQLGetTables and SQLGetViews rethrow. The encryption helpers all read the
' module-level DBConnection, which SQLGetEncryptedObjectList assigns before calling any of them.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Text

Partial Module SQL

#Region "Data Retrieval"

    Friend Function SqlGetDataTable(ByVal Query As String, ByVal SQLServer As String, ByVal SQLDatabase As String, ByVal SQLUsername As String, ByVal SQLPass As String) As DataTable
        ' The connection is built by SQLConnect from the caller's server and credentials, using
        ' the same fixed arguments as the reconnect below. It is opened only when SQLConnect did
        ' not already return it open.
        Dim SC As SqlConnection = SQLConnect(SQLServer, "SQL", SQLDatabase, SQLUsername, SQLPass, 90, 500, "")
        If SC.State <> Data.ConnectionState.Open Then SC.Open()

        Dim DT As DataTable = Nothing

        Try
            Dim Connected As Boolean = False

            ' Each pass builds a new command and adapter and refills. The retry branches leave
            ' Connected False, and there is no retry count, so the loop ends only on a successful
            ' fill or on an error that reaches the final Else branch.
            While Connected = False
                Try
                    Dim Command As New SqlCommand(Query, SC)
                    ' A CommandTimeout of 0 makes ADO.NET wait for the query without a time limit.
                    Command.CommandTimeout = 0

                    Dim DA As New SqlDataAdapter(Command)
                    ' A new DataTable on each pass keeps rows from a failed partial fill out of
                    ' the retry.
                    DT = New DataTable
                    DA.Fill(DT)

                    'release resources
                    Try
                        Command.Dispose()
                        Command = Nothing
                        DA.Dispose()
                        DA = Nothing
                    Catch ex As Exception

                    End Try

                    Connected = True
                Catch ex As Exception
                    ' The recovery path is chosen only from the exception's message text. For
                    ' example, a message containing "lock" sleeps for GRand(0, 500) milliseconds
                    ' and retries on the same connection.
                    If IsInStr(ex.Message, "lock") Or IsInStr(ex.Message, "already open datareader") Then
                        'database is locked, kick off a short delay and try again
                        System.Threading.Thread.Sleep(GRand(0, 500))
                    ElseIf IsInStr(ex.Message, "internal connection") Or IsInStr(ex.Message, "open and available") Then
                        'close connection, reconnect
                        Try
                            ' Before retrying, the broken connection is closed (errors ignored)
                            ' and disposed, and a new one is built with the same arguments. A
                            ' "ConnectionString property" message gets no such step and simply
                            ' retries.
                            SC.Close()
                        Catch ex2 As Exception

                        End Try

                        SC.Dispose()
                        SC = Nothing
                        SC = SQLConnect(SQLServer, "SQL", SQLDatabase, SQLUsername, SQLPass, 90, 500, "")
                        If SC.State <> Data.ConnectionState.Open Then SC.Open()
                    ElseIf IsInStr(ex.Message, "ConnectionString property") Then
                        'ignore
                    Else
                        ' Any message not matched above leaves the loop by rethrowing. "invalid
                        ' object name" is recognised here but handled the same way as any other
                        ' error.
                        If IsInStr(ex.Message, "invalid object name") Then
                            'table does not exist.. for whatever reason it might not exist (deleted table, non-default table not yet created, etc..)
                        End If
                        ' The connection opened here is closed before the error goes to the caller.
                        SC.Close()
                        Throw ex
                    End If
                End Try
            End While
        Catch ex As SqlClient.SqlException
            Throw ex
        End Try

        'release resources
        SqlGetDataTable = DT.Copy
        ' The caller gets the table made by DT.Copy, which copies structure and rows, so disposing
        ' DT here does not touch the returned table.
        Try
            DT.Dispose()
            DT = Nothing
        Catch ex As Exception

        End Try
        Try
            ' The connection is closed only on this success path, and any error while closing is
            ' ignored.
            SC.Close()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of every row, converted by GStr, as a string array. On a
    ''' SqlException the message is shown and the rows filled so far, usually none, are returned.
    ''' Fill opens and closes the connection itself when it is passed in closed.
    ''' </summary>
    Friend Function SQLGetArray(ByRef Connection As SqlConnection, ByVal Query As String) As String()
        Dim DA As New SqlDataAdapter(Query, Connection)
        Dim DS As New DataTable
        Dim Results As New List(Of String)

        Try
            DA.Fill(DS)
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        ' RowCount holds the last index, so an empty result gives -1, the loop does not run, and
        ' an empty array is returned.
        Dim RowCount As Integer = DS.Rows.Count - 1
        For X As Integer = 0 To RowCount
            Results.Add(GStr(DS.Rows(X)(0)))
        Next

        SQLGetArray = Results.ToArray
    End Function

    ''' <summary>
    ''' Returns the first column, in table order, whose name contains ColumnName,
    ''' case-insensitively. For example, "ID" also matches "OrderID". Query is appended after the
    ''' table name. All rows are fetched just to read the columns. Returns Nothing when no name
    ''' matches or the query fails.
    ''' </summary>
    Friend Function SQLGetColumn(ByRef Connection As SqlConnection, ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Query As String = "") As DataColumn
        ' Under Option Compare Text, = compares strings without regard to case, and Nothing equals
        ' "" here, so a Nothing Query also takes this branch.
        If Query = "" Then
            Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName, Connection)
            Dim DS As New DataSet
            Dim DC As New DataColumn

            Try
                DA.Fill(DS, TableName)
            Catch ex As SqlClient.SqlException
                MsgBox(ex.Message)
                Return Nothing
            End Try

            For Each DC In DS.Tables(TableName).Columns
                ' InStr returns the 1-based position of the match, which converts to True, or 0,
                ' which converts to False. An empty ColumnName makes InStr return 1, so the first
                ' column is returned.
                If InStr(DC.ColumnName.ToString, ColumnName, CompareMethod.Text) Then
                    Return DC
                End If
            Next
        Else
            ' Query is appended after a space, so it has to be a trailing clause. For example,
            ' "WHERE Active = 1" with table Orders gives "SELECT * FROM Orders WHERE Active = 1".
            Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName & " " & Query, Connection)
            Dim DS As New DataSet
            Dim DC As New DataColumn

            Try
                DA.Fill(DS, TableName)
            Catch ex As SqlClient.SqlException
                MsgBox(ex.Message)
                Return Nothing
            End Try

            For Each DC In DS.Tables(TableName).Columns
                If InStr(DC.ColumnName.ToString, ColumnName, CompareMethod.Text) Then
                    Return DC
                End If
            Next
        End If

        ' This line is reached only when the table was filled but no column name contained
        ' ColumnName.
        SQLGetColumn = Nothing
    End Function

    ''' <summary>
    ''' Returns the first row matched by the trailing Query clause. The row stays part of the table
    ''' inside the local DataSet.
    ''' </summary>
    Friend Function SQLGetRow(ByRef Connection As SqlConnection, ByVal TableName As String, ByVal Query As String) As DataRow
        Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName & " " & Query, Connection)
        Dim DS As New DataSet

        Try
            DA.Fill(DS, TableName)
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        Try
            ' After a failed fill the table is absent, and with no rows Rows(0) is out of range.
            ' The exception from either case is caught and turned into Nothing.
            Return DS.Tables(TableName).Rows(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row. ToString turns DBNull into an empty string, and no row, or no
    ''' table after a failed fill, gives an empty string too.
    ''' </summary>
    Friend Function SQLGetField(ByRef Connection As SqlConnection, ByVal TableName As String, ByVal FieldName As String, ByVal Query As String) As String
        Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName & " " & Query, Connection)
        Dim DS As New DataSet

        Try
            DA.Fill(DS, TableName)
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        If DS.Tables.Contains(TableName) AndAlso DS.Tables(TableName).Rows.Count > 0 Then
            ' A FieldName that is not in the result is not caught here, and Item raises an
            ' exception to the caller.
            SQLGetField = DS.Tables(TableName).Rows(0).Item(FieldName).ToString
        Else
            SQLGetField = ""
        End If
    End Function

    ''' <summary>
    ''' In this overload Query is a complete statement rather than a trailing clause. The first row
    ''' of the first result table is read through GStr instead of ToString.
    ''' </summary>
    Friend Function SQLGetField(ByRef Connection As SqlConnection, ByVal FieldName As String, ByVal Query As String) As String
        Dim DA As New SqlDataAdapter(Query, Connection)
        Dim DS As New DataSet

        Try
            DA.Fill(DS)
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        If DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
            SQLGetField = GStr(DS.Tables(0).Rows(0).Item(FieldName))
        Else
            SQLGetField = ""
        End If
    End Function

    ''' <summary>
    ''' Returns "" when any lookup fails, whether Row is Nothing or the column is missing. A DBNull
    ''' value also gives "" through ToString.
    ''' </summary>
    Friend Function SQLGetData(ByRef Row As DataRow, ByVal FieldName As String) As String
        Try
            SQLGetData = Row.Item(FieldName).ToString
        Catch ex As Exception
            SQLGetData = ""
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows by fetching all of them. After a failed fill the table is absent, so reading
    ''' its Rows raises an exception to the caller instead of returning a count.
    ''' </summary>
    Friend Function SQLGetRowCount(ByVal Connection As SqlConnection, ByVal TableName As String, Optional ByVal Query As String = "") As Integer
        If Query = "" Then
            Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName, Connection)
            Dim DS As New DataSet

            Try
                DA.Fill(DS, TableName)
            Catch ex As SqlClient.SqlException
                MsgBox(ex.Message)
            End Try

            SQLGetRowCount = DS.Tables(TableName).Rows.Count
        Else
            Dim DA As New SqlDataAdapter("SELECT * FROM " & TableName & " " & Query, Connection)
            Dim DS As New DataSet

            Try
                DA.Fill(DS, TableName)
            Catch ex As SqlClient.SqlException
                MsgBox(ex.Message)
            End Try

            SQLGetRowCount = DS.Tables(TableName).Rows.Count
        End If
    End Function

    Friend Function SQLGetFieldNames(ByVal Connection As SqlConnection, ByVal TableName As String) As Array
        ' TOP 1 keeps the transfer small. Fill still creates the table's columns when the result
        ' has no rows, so an empty table still yields its column names.
        Dim DA2 As New SqlDataAdapter("SELECT TOP 1 * FROM " & TableName, Connection)
        Dim DS2 As New DataSet
        Dim Fields As String() = New String() {}
        Dim DC2 As DataColumn
        Dim Counter As Integer = 0

        Try
            DA2.Fill(DS2, TableName)
        Catch ex As SqlClient.SqlException

        End Try

        Try
            ' The array is sized to the exact column count. If the fill failed, the table is
            ' missing, the exception is caught, and Fields stays the empty array created above.
            ReDim Fields(DS2.Tables(TableName).Columns.Count - 1)
            For Each DC2 In DS2.Tables(TableName).Columns
                Fields(Counter) = DC2.ColumnName.ToString
                Counter = Counter + 1
            Next
        Catch ex As Exception

        End Try

        SQLGetFieldNames = Fields
    End Function

    Friend Function SQLGetFieldNames(ByVal Connection As SqlConnection, ByVal TableName As String, ByVal SkipComputedColumns As Boolean) As Array
        ' Column names come from sys.columns in column_id order, which is table definition order.
        ' Quotes in the name are doubled, so O'Brien becomes 'O''Brien'. An unknown table makes
        ' OBJECT_ID return NULL, which gives no rows and an empty array.
        Dim DA2 As New SqlDataAdapter("SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('" & TableName.Replace("'", "''") & "')" & IIf(SkipComputedColumns, " AND is_computed = 0", "") & " ORDER BY column_id", Connection)
        Dim DS2 As New DataSet
        Dim Fields As String() = New String() {}

        Try
            DA2.Fill(DS2, TableName)
        Catch ex As SqlClient.SqlException

        End Try

        Try
            ReDim Fields(DS2.Tables(TableName).Rows.Count - 1)
            For Row As Integer = 0 To DS2.Tables(TableName).Rows.Count - 1
                ' With zero rows, the ReDim above creates an empty array and this loop does not
                ' run.
                Fields(Row) = DS2.Tables(TableName).Rows(Row).Item("name")
            Next
        Catch ex As Exception

        End Try

        SQLGetFieldNames = Fields
    End Function

    Friend Function SQLGetPrimaryKey(ByVal Connection As SqlConnection, ByVal TableName As String) As String()
        ' sp_pkeys returns one row per key column, in key order, and all of them are returned. For a
        ' composite key the caller sees every column name.
        Dim DA2 As New SqlDataAdapter("EXEC sp_pkeys '" & TableName.Replace("'", "''") & "'", Connection)
        Dim DS2 As New DataSet
        Dim KeyColumns As String() = New String() {}

        Try
            DA2.Fill(DS2)

            ' A table with no key gives zero rows, and ReDim to -1 gives an empty array. That
            ' array is not returned, so the caller gets Nothing, the same as after a failed query.
            ReDim KeyColumns(DS2.Tables(0).Rows.Count - 1)
            With DS2.Tables(0)
                For Column As Integer = 0 To .Rows.Count - 1
                    KeyColumns(Column) = .Rows(Column).Item("COLUMN_NAME")
                Next
            End With

            'use every result, or nothing when the table has no key..
            If KeyColumns.Length > 0 Then Return KeyColumns
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        'no index found
        SQLGetPrimaryKey = Nothing
    End Function

    ''' <summary>
    ''' Returns column 0 of each sysdatabases row. Without wildcards, NOT LIKE works as an
    ''' exact-name exclusion, subject to the server's collation. On a SqlException the message is
    ''' shown and Nothing is returned.
    ''' </summary>
    Friend Function SQLGetDatabases(ByVal Connection As SqlConnection, ByVal IncludeSystemDatabases As Boolean) As String()
        Dim DA As SqlDataAdapter
        If IncludeSystemDatabases = False Then
            DA = New SqlDataAdapter("SELECT * FROM master..sysdatabases WHERE (name NOT LIKE 'master') AND (name NOT LIKE 'model') AND (name NOT LIKE 'msdb') AND (name NOT LIKE 'ActEmailMessageStore') AND (name NOT LIKE 'tempdb')", Connection)
        Else
            DA = New SqlDataAdapter("SELECT * FROM master..sysdatabases", Connection)
        End If
        Dim DS As New DataSet

        Try
            ' "master" is only the name given to the table inside the local DataSet.
            DA.Fill(DS, "master")

            Dim DBs(DS.Tables("master").Rows.Count - 1) As String

            With DS.Tables("master")
                For DB As Integer = 0 To .Rows.Count - 1
                    DBs(DB) = .Rows(DB).Item(0)
                Next
            End With

            Return DBs
        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' DISTINCT on TABLE_NAME alone merges tables that share a name in different schemas into one
    ''' entry. A SqlException is passed on to the caller, not shown.
    ''' </summary>
    Friend Function SQLGetTables(ByVal Connection As SqlConnection, Optional ByVal IncludeViews As Boolean = False) As String()
        Dim DA As SqlDataAdapter
        If Not IncludeViews Then
            DA = New SqlDataAdapter("SELECT DISTINCT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME", Connection)
        Else
            DA = New SqlDataAdapter("SELECT DISTINCT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES ORDER BY TABLE_NAME", Connection)
        End If
        Dim DS As New DataSet

        Try
            DA.Fill(DS)

            Dim Tables(DS.Tables(0).Rows.Count - 1) As String

            With DS.Tables(0)
                For Table As Integer = 0 To .Rows.Count - 1
                    Tables(Table) = .Rows(Table).Item(0)
                Next
            End With

            Return Tables
        Catch ex As SqlClient.SqlException
            Throw ex
        End Try
    End Function

    Friend Function SQLGetViews(ByVal Connection As SqlConnection) As String()
        ' Every non-base-table entry in INFORMATION_SCHEMA.TABLES is returned, which means the
        ' views. Errors are rethrown, the same as in SQLGetTables.
        Dim DA As New SqlDataAdapter("SELECT DISTINCT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE != 'BASE TABLE' ORDER BY TABLE_NAME", Connection)
        Dim DS As New DataSet

        Try
            DA.Fill(DS)

            Dim Views(DS.Tables(0).Rows.Count - 1) As String

            With DS.Tables(0)
                For View As Integer = 0 To .Rows.Count - 1
                    Views(View) = .Rows(View).Item(0)
                Next
            End With

            Return Views
        Catch ex As SqlClient.SqlException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds statement text only and does not execute it. The connection is used just to look up
    ''' the primary key. Both rows detached gives an INSERT; otherwise an UPDATE of the changed
    ''' columns keyed on every primary-key column. Exceptions are swallowed and an empty string is
    ''' returned.
    ''' </summary>
    Friend Function SQLGetInsertUpdateCommand(ByVal TableName As String, ByVal OriginalRow As DataRow, ByVal UpdatedRow As DataRow, ByVal SQLServer As String, ByVal SQLDatabase As String, ByVal SQLUsername As String, ByVal SQLPassword As String, Optional ByVal SkipColumns As String = "") As String
        Dim SqlConnection As SqlConnection = Nothing

        Dim SQLStatement As String = ""

        Try
            ' The connection is opened only so SQLGetPrimaryKey can run. It is closed at the end
            ' whether or not the statement was built.
            SqlConnection = SQLConnect(SQLServer, "SQL", SQLDatabase, SQLUsername, SQLPassword, 90, 500, "")
            If SqlConnection.State <> ConnectionState.Open Then SqlConnection.Open()

            Dim PK As String() = SQLGetPrimaryKey(SqlConnection, TableName)

            ' A missing OriginalRow is replaced by a new detached row from UpdatedRow's table. So
            ' a new row that was never added to its table, passed with Nothing, produces an
            ' INSERT.
            If OriginalRow Is Nothing Then OriginalRow = UpdatedRow.Table.NewRow

            If OriginalRow.RowState = DataRowState.Detached And UpdatedRow.RowState = DataRowState.Detached Then
                'new row
                Dim Columns As New List(Of String)
                Dim ColumnNames As New StringBuilder
                Dim Data As New List(Of String)
                Dim DataValues As New StringBuilder

                SQLStatement = "INSERT INTO [" & TableName & "] ("
                For X As Integer = 0 To UpdatedRow.Table.Columns.Count - 1
                    ' Auto-increment columns, and columns whose names IsInStr finds in
                    ' SkipColumns, are left out of both the column list and the value list.
                    If Not UpdatedRow.Table.Columns(X).AutoIncrement And Not IsInStr(SkipColumns, UpdatedRow.Table.Columns(X).ColumnName) Then
                        ' The separator is written before every column after the first, based on
                        ' how many columns have been accepted so far.
                        If Columns.Count > 0 Then
                            ColumnNames.Append(", ")
                            DataValues.Append(", ")
                        End If

                        'fields
                        Columns.Add(UpdatedRow.Table.Columns(X).ColumnName)
                        ColumnNames.Append("[" & UpdatedRow.Table.Columns(X).ColumnName & "]")

                        'values
                        Data.Add(GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)))
                        ' Every value becomes a quoted text literal with single quotes doubled, so
                        ' O'Neil becomes 'O''Neil'. Text that is empty or only whitespace after
                        ' GStr becomes NULL instead, for example "  ".
                        If GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)).Replace("'", "''").Trim.Length > 0 Then
                            DataValues.Append("'" & GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)).Replace("'", "''") & "'")
                        Else
                            DataValues.Append("NULL")
                        End If
                    End If
                Next
                SQLStatement &= ColumnNames.ToString
                SQLStatement &= ") VALUES ("
                SQLStatement &= DataValues.ToString
                SQLStatement &= ")"
            Else
                Dim Columns As New List(Of String)
                Dim Data As New List(Of String)
                Dim ColumnNames As New StringBuilder

                SQLStatement = "UPDATE [" & TableName & "] SET "
                For X As Integer = 0 To UpdatedRow.Table.Columns.Count - 1
                    'compare changed columns
                    Dim UpdatedRowValue As Object = UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)
                    Dim OriginalRowValue As Object = OriginalRow(UpdatedRow.Table.Columns(X).ColumnName)
                    Dim Changed As Boolean = False

                    Try
                        ' And binds tighter than Or, so this reads as (updated is DBNull And
                        ' original is not) Or (updated is not DBNull And original is). A value
                        ' that becomes NULL, or stops being NULL, counts as changed.
                        If UpdatedRowValue.GetType Is GetType(System.DBNull) And Not (OriginalRowValue.GetType Is GetType(System.DBNull)) Or Not UpdatedRowValue.GetType Is GetType(System.DBNull) And OriginalRowValue.GetType Is GetType(System.DBNull) Then
                            Changed = True
                        ElseIf UpdatedRowValue.GetType Is OriginalRowValue.GetType Then
                            'both are the same type, compare the data
                            Try
                                If Not UpdatedRowValue.GetType Is GetType(System.DBNull) Then
                                    ' Equals compares text case-sensitively, so "abc" and "ABC"
                                    ' are treated as changed.
                                    If Not UpdatedRowValue.Equals(OriginalRowValue) Then
                                        Changed = True
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Else
                            'data changed pretty drastically (string to int, etc..) store data
                            Changed = True
                        End If
                    Catch ex As Exception

                    End Try
                    ' This overrides every decision above. Equal GStr text, case included, means
                    ' unchanged, even when the types differ.
                    If String.Equals(GStr(UpdatedRowValue), GStr(OriginalRowValue)) Then Changed = False


                    'add column to update statement if changed
                    If Changed And Not IsInStr(SkipColumns, UpdatedRow.Table.Columns(X).ColumnName) Then
                        ' Each changed column adds a "[Col] = 'value'" pair, or "[Col] = NULL" for
                        ' blank text, and pairs are separated by ", ".
                        If Columns.Count > 0 Then ColumnNames.Append(", ")
                        Columns.Add(UpdatedRow.Table.Columns(X).ColumnName)
                        Data.Add(GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)))
                        If GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)).Replace("'", "''").Trim.Length > 0 Then
                            ColumnNames.Append("[" & UpdatedRow.Table.Columns(X).ColumnName & "] = '" & GStr(UpdatedRow(UpdatedRow.Table.Columns(X).ColumnName)).Replace("'", "''") & "'")
                        Else
                            ColumnNames.Append("[" & UpdatedRow.Table.Columns(X).ColumnName & "] = NULL")
                        End If
                    End If
                Next
                ' When SQLGetPrimaryKey returned Nothing, building the WHERE clause next throws.
                ' The catch below then returns an empty string, even when no column changed.
                SQLStatement &= ColumnNames.ToString
                ' The key values come from OriginalRow, so an edited key still targets the old
                ' row. Every column of a composite key is matched.
                SQLStatement &= " WHERE " & String.Join(" AND ", PK.Select(Function(Key) "[" & Key & "] = '" & GStr(OriginalRow(Key)).Replace("'", "''") & "'"))
                ' When no column changed, the text is replaced by a SELECT TOP 0, which returns no
                ' rows and changes nothing when run.
                If Columns.Count = 0 Then SQLStatement = "SELECT TOP 0 * FROM [" & TableName & "]"
            End If
        Catch ex As Exception
            ' A statement left half built, such as an UPDATE without its WHERE, is not returned.
            SQLStatement = ""
        End Try

        ' The connection is closed only if it got as far as being open, so a failure inside
        ' SQLConnect skips the close.
        If SqlConnection IsNot Nothing AndAlso SqlConnection.State = ConnectionState.Open Then SqlConnection.Close()

        Return SQLStatement
    End Function

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Holds a single name. It is the base type for every row read by GetEncryptedObjectNames, and
    ''' the trigger-table lookup returns it directly.
    ''' </summary>
    Friend Class RootObject
        Public ObjectName As String
    End Class

    ''' <summary>
    ''' Adds no members. It is the result type of the procedure, function, view and trigger lookups.
    ''' </summary>
    Friend Class EncryptedObject
        Inherits RootObject
    End Class

    ''' <summary>
    ''' Runs a catalogue query of Database over DBConnection and returns the names in its first
    ''' column. Database is quoted as a name; Schema and Table go as parameters.
    ''' </summary>
    Private Function GetEncryptedObjectNames(Of T As {RootObject, New})(ByVal Database As String, ByVal Query As String, ByVal Schema As String, Optional ByVal Table As String = "") As List(Of T)
        Dim Output As New List(Of T)
        ' Every [DB] placeholder becomes the bracketed database name with ] doubled, so My]Db
        ' becomes [My]]Db]. The query runs on the module-level DBConnection, which has to be open
        ' before the call because ExecuteReader does not open it.
        Dim Command As New SqlCommand(Query.Replace("[DB]", "[" & Database.Replace("]", "]]") & "]"), DBConnection)
        Command.Parameters.AddWithValue("@Schema", Schema)
        ' @Table is always added, with "" by default. Queries that do not reference it ignore it.
        Command.Parameters.AddWithValue("@Table", Table)
        Using Reader As SqlDataReader = Command.ExecuteReader()
            While Reader.Read()
                ' Each row's first column goes through GStr into ObjectName of a new T, in the
                ' order the query returns.
                Output.Add(New T With {.ObjectName = GStr(Reader(0))})
            End While
        End Using
        Return Output
    End Function

    Private Function GetEncryptedModules(ByVal Database As String, ByVal Types As String, ByVal Schema As String) As List(Of EncryptedObject)
        ' Types is pasted into the IN list as written, so "'FN', 'IF', 'TF'" gives IN ('FN', 'IF',
        ' 'TF'). An object is listed when its sys.sql_modules definition is NULL, which SQL Server
        ' reports for modules created WITH ENCRYPTION.
        Return GetEncryptedObjectNames(Of EncryptedObject)(Database, "SELECT o.name FROM [DB].sys.objects o INNER JOIN [DB].sys.sql_modules m ON m.object_id = o.object_id " &
                                                                    "INNER JOIN [DB].sys.schemas s ON s.schema_id = o.schema_id WHERE m.definition IS NULL AND s.name = @Schema AND o.type IN (" & Types & ") ORDER BY o.name", Schema)
    End Function

    Friend Function GetEncryptedStoredProcedures(ByVal Database As String, ByVal Schema As String) As List(Of EncryptedObject)
        Return GetEncryptedModules(Database, "'P'", Schema)
    End Function

    Friend Function GetEncryptedUDFs(ByVal Database As String, ByVal Schema As String) As List(Of EncryptedObject)
        ' FN, IF and TF are SQL Server's type codes for scalar, inline table-valued and
        ' table-valued functions.
        Return GetEncryptedModules(Database, "'FN', 'IF', 'TF'", Schema)
    End Function

    Friend Function GetEncryptedViews(ByVal Database As String, ByVal Schema As String) As List(Of EncryptedObject)
        Return GetEncryptedModules(Database, "'V'", Schema)
    End Function

    Friend Function GetEncryptedTriggers(ByVal Database As String, ByVal Table As String, ByVal Schema As String) As List(Of EncryptedObject)
        ' The triggers are matched by their parent table's name and schema, so each call covers a
        ' single table.
        Return GetEncryptedObjectNames(Of EncryptedObject)(Database, "SELECT tr.name FROM [DB].sys.triggers tr INNER JOIN [DB].sys.sql_modules m ON m.object_id = tr.object_id " &
                                                                    "INNER JOIN [DB].sys.tables t ON t.object_id = tr.parent_id INNER JOIN [DB].sys.schemas s ON s.schema_id = t.schema_id " &
                                                                    "WHERE m.definition IS NULL AND s.name = @Schema AND t.name = @Table ORDER BY tr.name", Schema, Table)
    End Function

    ''' <summary>
    ''' The tables of the schema that carry at least one encrypted trigger.
    ''' </summary>
    Friend Function GetEncryptedTriggerTables(ByVal Database As String, ByVal Schema As String) As List(Of RootObject)
        ' DISTINCT makes a table with several encrypted triggers appear only once.
        Return GetEncryptedObjectNames(Of RootObject)(Database, "SELECT DISTINCT t.name FROM [DB].sys.triggers tr INNER JOIN [DB].sys.sql_modules m ON m.object_id = tr.object_id " &
                                                                "INNER JOIN [DB].sys.tables t ON t.object_id = tr.parent_id INNER JOIN [DB].sys.schemas s ON s.schema_id = t.schema_id " &
                                                                "WHERE m.definition IS NULL AND s.name = @Schema ORDER BY t.name", Schema)
    End Function
    ''' <summary>
    ''' Collects names in a fixed order: procedures, then triggers table by table, then tables that
    ''' carry encrypted triggers, then functions, then views, all in schema dbo. Table names and
    ''' object names are mixed in one array. If nothing is found, the result is an empty array.
    ''' </summary>
    Friend Function SQLGetEncryptedObjectList(ByRef MyConn As SqlConnection) As String()
        Dim ObjectNames As New ArrayList
        Dim Counter As Integer = 0 'no. of records returned
        Dim Counter2 As Integer = 0 'current record
        Dim EncryptedObjects As List(Of EncryptedObject) = Nothing
        Dim TriggerTables As List(Of RootObject) = Nothing
        ' SQLGetTables runs on MyConn directly, before DBConnection is assigned, and passes any
        ' SqlException on to the caller.
        Dim Tables As String() = SQLGetTables(MyConn)

        ' Every Get* helper called below reads DBConnection, so this assignment has to come before
        ' the first of them.
        DBConnection = MyConn

        'Select all encrypted SPROCs
        EncryptedObjects = GetEncryptedStoredProcedures(MyConn.Database, "dbo")
        'add stored procedures to the end of the current list
        Counter = EncryptedObjects.Count - 1
        For Counter2 = 0 To Counter
            ObjectNames.Add(EncryptedObjects(Counter2).ObjectName)
        Next

        'Select all encrypted Triggers
        'Loop through each table in the database
        For Counter = 0 To Tables.Length - 1
            ' One query runs per table. SQLGetTables lists tables from every schema, but this
            ' lookup filters on dbo, so a table of the same name in another schema returns
            ' nothing.
            EncryptedObjects = GetEncryptedTriggers(MyConn.Database, Tables(Counter), "dbo")
            For Counter2 = 0 To EncryptedObjects.Count - 1
                ObjectNames.Add(EncryptedObjects(Counter2).ObjectName)
            Next
        Next

        'Select all encrypted trigger tables
        TriggerTables = GetEncryptedTriggerTables(MyConn.Database, "dbo")
        'add to list
        Counter = TriggerTables.Count - 1
        For Counter2 = 0 To Counter
            ObjectNames.Add(TriggerTables(Counter2).ObjectName)
        Next

        'Select all encrypted UDFs
        EncryptedObjects = GetEncryptedUDFs(MyConn.Database, "dbo")
        'add to list
        Counter = EncryptedObjects.Count - 1
        For Counter2 = 0 To Counter
            ObjectNames.Add(EncryptedObjects(Counter2).ObjectName)
        Next

        'select all encrypted views
        EncryptedObjects = GetEncryptedViews(MyConn.Database, "dbo")
        'add to list
        Counter = EncryptedObjects.Count - 1
        For Counter2 = 0 To Counter
            ObjectNames.Add(EncryptedObjects(Counter2).ObjectName)
        Next


        ' With no names collected, Output is declared with an upper bound of -1, which makes an
        ' empty array.
        Dim Output(ObjectNames.Count - 1) As String

        For Counter = 0 To ObjectNames.Count - 1
            Output(Counter) = ObjectNames(Counter)
        Next

        Return Output
    End Function
#End Region

End Module
