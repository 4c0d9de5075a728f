' Wraps SqlClient access to SQL Server: it builds connection strings, opens connections, runs
' commands with retries, fills DataTables and DataSets, lists triggers and builds column lists
' that skip computed columns. Option Compare Text makes the string = and InStr comparisons here
' ignore case, so the error-message matching done through IsInStr does too. The query helpers take
' the caller's connection ByRef, and when they meet a dropped or broken connection they replace it
' with a new one built from its ConnectionString and Database, so the caller's variable can change
' during a call. Failed statements are retried after a random 0 to 500 ms pause from GRand, with
' the retry branch chosen by substrings of the exception message. The connection-based
' SqlExecuteCommand writes to the Windows event log through CreateEventLog before it gives up.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Threading

Partial Module SQL

    Private DBConnection As SqlConnection
    Private DBDataAdapter As SqlDataAdapter
    Private ParentName As String
    Private _decryptionCommand As SqlCommand
    Private _isAborting As Boolean

    ''' <summary>
    ''' Turns any database value into a string through a chain of fallbacks: DBNull and Nothing give
    ''' an empty string, a Byte() is decoded by ByteArrayToString, and anything else uses ToString,
    ''' then CStr, then an empty string if both fail.
    ''' </summary>
    Friend Function GStr(ByVal Input As Object) As String
        If TypeOf Input Is DBNull Then Return ""
        If Input Is Nothing Then Return ""
        ' A Byte() is decoded as text here because ToString on an array returns only its type
        ' name.
        If TypeOf Input Is Byte() Then Return ByteArrayToString(CType(Input, Byte()))
        Try
            Return Input.ToString
        Catch Ex As Exception
            Try
                Return CStr(Input)
            Catch
                Return ""
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Decodes with the system's default encoding and then removes every NUL character, so a
    ''' fixed-width field holding 'AB' followed by two zero bytes comes back as 'AB'.
    ''' </summary>
    Private Function ByteArrayToString(arrInput() As Byte) As String
        Return System.Text.Encoding.Default.GetString(arrInput).Replace(Chr(0), "")
    End Function

    ''' <summary>
    ''' Generates a select statement that includes only the selectable columns (e.g. no computed columns) for the specified table.
    ''' </summary>
    ''' <param name="TableName">Table to perform select statement generation for.</param>
    ''' <param name="Connection">Connection to SQL database.</param>
    ''' <returns>String containing the SELECT list for the specified table.</returns>
    ''' <remarks>This isn't really used for anything other than hackerous methods.  Phase out when able.</remarks>
    ''' 
    Friend Function GetSelectStatement(ByVal TableName As String, ByVal Connection As System.Data.SqlClient.SqlConnection) As String

        Dim ConnectionToUse As SqlConnection
        Dim TableInfoDT, ComputedColumnInfoDT As DataTable
        Dim Output As String

        ConnectionToUse = Connection
        TableInfoDT = Nothing
        ComputedColumnInfoDT = Nothing

        Try
            ' Computed columns are found through sys.computed_columns by the table's object id.
            ' The name has its single quotes doubled so it can sit inside the string literal.
            ComputedColumnInfoDT = SqlGetDataTable(ConnectionToUse, "SELECT * FROM sys.computed_columns " & _
                     "WHERE object_id = OBJECT_ID('" & TableName.Replace("'", "''") & "')")
        Catch ex As Exception

        End Try

        Try
            ' INFORMATION_SCHEMA.COLUMNS is filtered on TABLE_NAME alone, so a bare table name
            ' such as Orders is expected here rather than one with a schema prefix.
            TableInfoDT = SqlGetDataTable(ConnectionToUse, "SELECT * FROM INFORMATION_SCHEMA.COLUMNS " & _
                     "WHERE TABLE_NAME = '" & TableName.Replace("'", "''") & "'")
        Catch ex As Exception

        End Try

        Output = "SELECT "

        For i As Integer = 0 To TableInfoDT.Rows.Count - 1
            ' A column is kept only when no row of the computed-column table carries its name.
            ' DataTable.Select filters the rows already fetched, in memory, without another round
            ' trip.
            If ComputedColumnInfoDT.Select("Name = '" & TableInfoDT.Rows(i)("COLUMN_NAME") & "'").Length() = 0 Then
                ' 'SELECT ' trims to six characters, so a length above seven means at least one
                ' column is already listed and a comma must come first. For columns Id, Name and a
                ' computed Total, this gives 'SELECT [Id], [Name]'.
                If Output.Trim().Length > 7 Then
                    Output += ", "
                End If
                Output += "[" & TableInfoDT.Rows(i)("COLUMN_NAME") & "]"
            End If
        Next

        ' The table name is bracketed as given, so Orders ends the statement with ' FROM
        ' [Orders]'.
        Output += " FROM [" & TableName & "]"

        Return Output

    End Function

    ''' <summary>
    ''' Builds a connection string from the arguments, opens the connection and returns it open; an
    ''' exception from Open reaches the caller. Every variant sets the connect timeout, the pool
    ''' size and MultipleActiveResultSets=True, and appends the optional application name.
    ''' </summary>
    Friend Function SQLConnect(ByVal Server As String, _
                                        ByVal ConnectionType As String, _
                                        Optional ByVal Database As String = "master", _
                                        Optional ByVal Username As String = "", _
                                        Optional ByVal Password As String = "", _
                                        Optional ByVal Timeout As Integer = 90, _
                                        Optional ByVal MaxPoolSize As Integer = 100, _
                                        Optional ByVal AppName As String = "") As SqlConnection

        ' When one particular server is requested from one particular machine, a local instance is
        ' used instead; every other server name is passed through unchanged.
        If Server.ToUpper = "DBHOST.EXAMPLE\ACT7" And System.Environment.MachineName.ToUpper = "DEVBOX" Then
            Server = "DEVBOX\ACT7"
        End If

        ' A non-blank AppName becomes an 'Application Name=...;' pair at the end of the string; a
        ' blank one adds nothing.
        If AppName.Trim.Length > 0 Then AppName = "Application Name=" & AppName & ";"

        ' This local shadows the module-level DBConnection, so the field is left untouched.
        Dim DBConnection As SqlClient.SqlConnection = Nothing

        ' SSPI, INTEGRATED and WINDOWS all produce the same Windows-authentication string, and SQL
        ' produces a UID/PWD string. Under Option Compare Text the match ignores case anyway. Any
        ' other type chooses by Username: a non-empty one means a SQL login and an empty one means
        ' Windows authentication.
        Select Case UCase(ConnectionType)
            Case "SSPI"
                DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;" & _
                                                                                        "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                         "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "INTEGRATED"
                DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                            ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                             "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "WINDOWS"
                DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                            ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                            "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "SQL"
                DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";" & _
                                                                                    "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                    "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case Else
                If Username <> "" Then
                    DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";" & _
                                                                                    "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                    "Max Pool Size=" & MaxPoolSize & ";" & AppName)
                Else
                    DBConnection = New SqlClient.SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                          ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                          "Max Pool Size=" & MaxPoolSize & ";" & AppName)
                End If
        End Select

        DBConnection.Open()

        Return DBConnection

    End Function

    ''' <summary>
    ''' Returns the same string SQLConnect would build, including the server substitution, without
    ''' opening anything. The one difference is that the Application Name comes from the executing
    ''' assembly's name rather than from a parameter.
    ''' </summary>
    Friend Function SQLConnectReturnString(ByVal Server As String, _
                                        ByVal ConnectionType As String, _
                                        Optional ByVal Database As String = "master", _
                                        Optional ByVal Username As String = "", _
                                        Optional ByVal Password As String = "", _
                                        Optional ByVal Timeout As Integer = 90, _
                                        Optional ByVal MaxPoolSize As Integer = 100) As String

        If Server.ToUpper = "DBHOST.EXAMPLE\ACT7" And System.Environment.MachineName.ToUpper = "DEVBOX" Then
            Server = "DEVBOX\ACT7"
        End If

        Dim Output As String

        Dim AppName As String = ""

        Try
            ' If the assembly name can't be read, AppName stays empty and no Application Name pair
            ' is added.
            AppName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString
        Catch ex As Exception

        End Try

        If AppName.Trim.Length > 0 Then AppName = "Application Name=" & AppName & ";"

        Select Case UCase(ConnectionType)
            Case "SSPI"
                Output = ("SERVER=" & Server & ";Integrated Security=SSPI;" & _
                                                                                        "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                         "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "INTEGRATED"
                Output = ("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                            ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                             "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "WINDOWS"
                Output = ("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                            ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                            "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case "SQL"
                Output = ("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";" & _
                                                                                    "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                    "Max Pool Size=" & MaxPoolSize & ";" & AppName)
            Case Else
                If Username <> "" Then
                    Output = ("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";" & _
                                                                                    "DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                    "Max Pool Size=" & MaxPoolSize & ";" & AppName)
                Else
                    Output = ("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & _
                                                                                          ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;" & _
                                                                                          "Max Pool Size=" & MaxPoolSize & ";" & AppName)
                End If
        End Select

        Return Output

    End Function

    ''' <summary>
    ''' Closes the connection and reports whether its State is Closed afterwards. It does not
    ''' dispose the object, so the same connection can be opened again.
    ''' </summary>
    Friend Function SQLClose(ByRef Connection As SqlConnection) As Boolean

        Connection.Close()
        If Connection.State = ConnectionState.Closed Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Runs 'SELECT * FROM ' plus TableName, followed by Query as a trailing clause when one is
    ''' given. For TableName Orders and Query 'WHERE Id = 5', the text is 'SELECT * FROM Orders
    ''' WHERE Id = 5'. A SqlException is shown in a message box unless NoErrors is True, and the
    ''' DataSet is returned in either case; other exceptions pass to the caller.
    ''' </summary>
    Friend Function SQLGetDataSet(ByRef Connection As SqlConnection, _
                                                    ByVal TableName As String, _
                                                    Optional ByVal Query As String = "", _
                                                    Optional ByVal NoErrors As Boolean = False) As DataSet

        If Query = "" Then
            ' This local adapter shadows the module-level DBDataAdapter.
            Dim DBDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM " & TableName, Connection)
            Dim TableDS As New DataSet
            Try
                DBDataAdapter.Fill(TableDS)
            Catch SQLEx As SqlClient.SqlException
                If NoErrors = False Then
                    MsgBox(SQLEx.Message)
                End If
            End Try
            Return TableDS
        Else
            Dim DBDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM " & TableName & " " & Query, Connection)
            Dim TableDS As New DataSet
            Try
                DBDataAdapter.Fill(TableDS)
            Catch SQLEx As SqlClient.SqlException
                If NoErrors = False Then
                    MsgBox(SQLEx.Message)
                End If
            End Try
            Return TableDS
        End If

    End Function

    Friend Function SQLGetTriggers(ByRef Connection As SqlConnection) As DataTable

        ' Lists triggers whose parent is a user table, with their owner, schema and table name
        ' plus one OBJECTPROPERTY flag column for each trigger kind and for the disabled state.
        ' The inner join to sys.tables drops triggers whose parent is not a table. Rows come back
        ' through SqlGetDataTable, so its retry and reconnect rules apply.
        Return SqlGetDataTable(Connection, "SELECT sysobjects.name AS trigger_name, " & _
                                            "USER_NAME(sysobjects.uid) AS trigger_owner, " & _
                                            "s.name AS table_schema, " & _
                                            "OBJECT_NAME(parent_obj) AS table_name, " & _
                                            "OBJECTPROPERTY( id, 'ExecIsUpdateTrigger') AS isupdate, " & _
                                            "OBJECTPROPERTY( id, 'ExecIsDeleteTrigger') AS isdelete, " & _
                                            "OBJECTPROPERTY( id, 'ExecIsInsertTrigger') AS isinsert, " & _
                                            "OBJECTPROPERTY( id, 'ExecIsAfterTrigger') AS isafter, " & _
                                            "OBJECTPROPERTY( id, 'ExecIsInsteadOfTrigger') AS isinsteadof, " & _
                                            "OBJECTPROPERTY(id, 'ExecIsTriggerDisabled') AS [disabled] " & _
                                            "FROM sysobjects " & _
                                            "INNER JOIN sys.tables t ON sysobjects.parent_obj = t.object_id " & _
                                            "INNER JOIN sys.schemas s ON t.schema_id = s.schema_id " & _
                                            "WHERE sysobjects.type = 'TR'")

    End Function

    ''' <summary>
    ''' Substring test that ignores case, because InStr follows Option Compare Text. For that reason
    ''' the retry loops' 'lock' check also matches messages such as 'Lock request time out' or
    ''' 'deadlocked'.
    ''' </summary>
    Private Function IsInStr(ByVal Haystack As String, ByVal Needle As String) As Boolean

        If InStr(Haystack, Needle) > 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Writes one entry to the event log under the AppName source, registering that source in the
    ''' Application log if it is missing. If registration fails, for example for lack of rights, the
    ''' entry is written under the source 'WMI' instead. Every exception is swallowed, so a logging
    ''' failure never reaches the caller.
    ''' </summary>
    Private Sub CreateEventLog(ByVal AppName As String, ByVal Message As String, ByVal Type As EventLogEntryType)

        Try
            Dim SourceCreated As Boolean = False
            If EventLog.SourceExists(AppName) = False Then
                'The event log doesn't exist, create it
                Try
                    EventLog.CreateEventSource(AppName, "Application")
                    SourceCreated = True
                Catch Ex As Exception
                    'Failure to install an appropriate security policy on customers machines will prevent source creation.  Catch that and continue
                End Try
                If SourceCreated = False Then
                    AppName = "WMI"
                    SourceCreated = True
                End If
            Else
                SourceCreated = True
            End If
            If SourceCreated Then
                EventLog.WriteEntry(AppName, Message, Type)
            End If
        Catch Ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns an integer from Min to Max inclusive. The array has Abs(Max - Min) + 1 elements,
    ''' because a VB array bound is an upper bound. It is filled with random bytes from 1 to 255,
    ''' which are summed and reduced modulo the array length. For GRand(0, 500), that means 501
    ''' bytes, and the remainder, and therefore the result, lies in 0..500.
    ''' </summary>
    Private Function GRand(ByVal Min As Integer, ByVal Max As Integer) As Integer

        Dim bin(System.Math.Abs(Max - Min)) As Byte
        Dim rngProv As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
        rngProv.GetNonZeroBytes(bin)
        Dim iSum As Integer = 0
        For i As Integer = 0 To bin.Length - 1
            iSum += bin(i)
        Next
        iSum = iSum Mod bin.Length 'If sum is greater than range span, bring it into range
        Return Min + iSum

    End Function

    ''' <summary>
    ''' Runs CommandText with ExecuteNonQuery on the caller's connection and returns the count it
    ''' reports. Any exception causes a random pause of up to 500 ms and another attempt.
    ''' </summary>
    Friend Function SqlExecuteCommand(ByVal CommandText As String, ByRef Connection As SqlConnection) As Integer

        Dim Success As Boolean = False
        Dim Output As Integer = 0
        Dim SqlCom As SqlCommand
        Dim UltimateEx As Exception = Nothing
        Dim AttemptNum As Integer = 0

        Do Until Success = True

            ' This check sits at the top of the loop, so it runs after the tenth failure and its
            ' pause. Failures 1 through 10 raise AttemptNum to 10, and the query is logged and
            ' thrown before an eleventh attempt.
            If AttemptNum = 10 Then 'write to event log before we throw the exception
                CreateEventLog(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString, _
                               "Error executing query:  " & CommandText & vbCrLf & UltimateEx.Message & vbCrLf & UltimateEx.StackTrace, EventLogEntryType.Error) 'eventlog
                Throw New Exception("Error executing query:  " & CommandText, UltimateEx)
            End If

            Try
                SqlCom = New SqlCommand(CommandText, Connection) '1 MB leak per 1000 loops
                Output = SqlCom.ExecuteNonQuery() '1 MB leak per 1000 loops - Shows up as the DataTable somewhere.  Disposing them doesn't seem to repair the leak
                Success = True

            Catch ex As Exception
                ' The latest exception is kept so the event log entry and the thrown exception
                ' carry it as the cause.
                UltimateEx = ex
                AttemptNum += 1
                Threading.Thread.Sleep(GRand(0, 500)) 'This was 5000 originally, but its causing delays of our scripts inadvertently.  I lowered it to the average time that it took to get back into sqlexecutecommand.

            End Try 'try
        Loop 'Until success = true

        Return Output

    End Function

    Friend Function SqlExecuteCommand(ByVal CommandText As String, _
                                      ByVal SQLServer As String, _
                                      ByVal SQLDatabase As String, _
                                      ByVal SQLUsername As String, _
                                      ByVal SQLPass As String) As Integer

        ' Opens a separate connection with a SQL login, a pool of up to 500 and no application
        ' name, and owns it for this call only. Retries have no attempt limit. An error mentioning
        ' the ConnectionString property loops straight back with no pause.
        Dim SQLCon As SqlConnection = SQLConnect(SQLServer, "SQL", SQLDatabase, SQLUsername, SQLPass, 90, 500, "")

        If SQLCon.State <> ConnectionState.Open Then
            SQLCon.Open()
        End If

        Dim Success As Boolean = False
        Dim Output As Integer = 0
        Dim SqlCom As SqlCommand

        Do Until Success = True

            Try
                SqlCom = New SqlCommand(CommandText, SQLCon)
                Output = SqlCom.ExecuteNonQuery()
                Success = True

            Catch ex As Exception

                ' Lock and open-reader errors retry on the same connection after a random pause
                ' from 0 to 500 ms.
                If IsInStr(ex.Message, "lock") Or IsInStr(ex.Message, "already open datareader") Then
                    Thread.Sleep(GRand(0, 500))
                ElseIf IsInStr(ex.Message, "internal connection") Or IsInStr(ex.Message, "open and available") Then 'this creates an infinite loop of new connections in the pool
                    ' A broken or unavailable connection is discarded and replaced by a fresh one
                    ' with the same settings. If SQLConnect throws here, that exception leaves the
                    ' method.
                    Try
                        SQLCon.Close()
                    Catch ex2 As Exception

                    End Try
                    SQLCon.Dispose()
                    SQLCon = Nothing
                    SQLCon = SQLConnect(SQLServer, "SQL", SQLDatabase, SQLUsername, SQLPass, 90, 500, "")
                    If SQLCon.State <> ConnectionState.Open Then
                        SQLCon.Open()
                    End If
                ElseIf IsInStr(ex.Message, "ConnectionString property") Then 'Need to cache the SQLConnection's ConnString when we create the connection.
                Else
                    ' The connection owned here is released before the error goes to the caller.
                    SQLCon.Dispose()
                    Throw ex
                End If

            End Try 'try

        Loop 'Until success = true

        ' Close and Dispose errors are swallowed, so once the command has run the count is
        ' returned.
        Try
            SQLCon.Close()
        Catch ex As Exception

        End Try

        Try
            SQLCon.Dispose()
            SQLCon = Nothing
        Catch ex As Exception

        End Try

        Return Output

    End Function

    ''' <summary>
    ''' Runs Query and returns an independent copy of its first result set, or Nothing when
    ''' Connection is Nothing. Lock or open-reader errors pause and retry, and connection errors
    ''' reconnect and retry. ConnectionString errors retry at once until the 30-attempt limit.
    ''' Anything else throws unless it is the missing-result-set case.
    ''' </summary>
    Friend Function SqlGetDataTable(ByRef Connection As SqlConnection, _
                                    ByVal Query As String) As DataTable
        'This SQL connection is open during the life cycle of the product i.e. it's never closed unless an unhandled error occurs.
        'When we create a new datatable, we need to tell it to copy the original datatable to x, so that we don't work with resources
        'held by SQL.  In most cases, all of these methods that populate datatables like this would be locking tables and waiting for
        'tables to become unlocked by other processes unless they closed their SQLConnections unless we made the datatable independent
        'of SQL's db.  ACT was consuming 18 Mb per minute because of this, and it took about 8 hours to lock everything up.  Now it does it
        'because of a certain hotfix query not reading a data reader that should be opening on an open connection.  Click X amount of times and
        'crash - due to locking
        If Connection Is Nothing = False Then
            ' A connection that isn't open is rebuilt before the query. If the reopen fails, the
            ' error is swallowed here, and the first attempt then fails with an 'open and
            ' available' message, which leads to the reconnect branch.
            If Connection.State <> ConnectionState.Open Then
                Dim ConnectionString As String = Connection.ConnectionString
                Dim Database As String = Connection.Database
                Try
                    Connection.Dispose()
                    Connection = Nothing
                Catch ex As Exception

                End Try
                Try
                    Connection = New SqlConnection(ConnectionString)
                    Connection.Open()
                    ' ChangeDatabase restores the database that was current before, which can
                    ' differ from the one named in the connection string.
                    Connection.ChangeDatabase(Database)
                Catch ex As Exception

                End Try
            End If

            Dim DT As DataTable = Nothing
            Dim DTCopy As DataTable

            Try
                Dim Success As Boolean = False
                Dim AttemptNum As Integer = 0
                Dim SqlCom As SqlCommand
                Dim SqlDatAdapt As SqlDataAdapter
                Dim TempDataset As DataSet

                Do Until Success = True
                    Try
                        SqlCom = New SqlCommand(Query, Connection)
                        ' A CommandTimeout of 0 lets the query run with no time limit.
                        SqlCom.CommandTimeout = 0
                        SqlDatAdapt = New SqlDataAdapter(SqlCom)
                        TempDataset = New DataSet("Data")
                        ' Fill adds one DataTable per result set; only the first is kept.
                        SqlDatAdapt.Fill(TempDataset)
                        DT = TempDataset.Tables(0)
                        Try
                            SqlCom.Dispose()
                            SqlCom = Nothing
                            SqlDatAdapt.Dispose()
                            SqlDatAdapt = Nothing

                        Catch ex As Exception

                        End Try
                        Success = True
                    Catch ex As Exception
                        ' Every failure counts toward AttemptNum, including lock and reconnect
                        ' retries, but only the ConnectionString and Else branches compare it with 30.
                        AttemptNum += 1

                        ' These retries reuse the same connection after a pause of up to 500 ms
                        ' from GRand.
                        If IsInStr(ex.Message, "lock") Or IsInStr(ex.Message, "already open datareader") Then
                            Thread.Sleep(GRand(0, 500))

                        ElseIf IsInStr(ex.Message, "internal connection") Or IsInStr(ex.Message, "open and available") Then
                            ' The caller's connection is replaced, and its ConnectionString and
                            ' Database are read before disposal so the new connection matches.
                            ' Reconnect errors are swallowed, and the next pass of the loop meets
                            ' them.
                            Dim ConnectionString As String = Connection.ConnectionString
                            Dim Database As String = Connection.Database
                            Try
                                Connection.Dispose()
                                Connection = Nothing
                            Catch ex2 As Exception

                            End Try
                            Try
                                Connection = New SqlConnection(ConnectionString)
                                Connection.Open()
                                Connection.ChangeDatabase(Database)
                            Catch ex2 As Exception

                            End Try

                        ElseIf IsInStr(ex.Message, "ConnectionString property") Then 'Need to cache the SQLConnection's ConnString when we create the connection.
                            ' These retries run at once, with no pause between them.
                            If AttemptNum >= 30 Then Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex) 'eventlog
                        Else
                            ' Below 30, this branch still throws unless the error is the
                            ' missing-result-set case, so the limit only decides which Throw runs.
                            If AttemptNum >= 30 Then
                                Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex) 'eventlog
                            Else
                                'This code will run to prevent no table index exceptions in the event that this occurrence is normal
                                Dim ShouldRecover As Boolean = False
                                If ex Is Nothing = False Then
                                    ' Reading Tables(0) from a DataSet that Fill left empty raises
                                    ' an IndexOutOfRangeException whose message is 'Cannot find
                                    ' table 0.', and this test recognises it.
                                    If IsInStr(ex.Message, "Cannot find table 0") Then
                                        ShouldRecover = True
                                        ' A query that returns no result set, such as an update,
                                        ' gives this placeholder table named "Nothing", and the
                                        ' loop ends without running it again.
                                        DT = New DataTable
                                        DT.TableName = "Nothing"
                                        Success = True
                                    End If
                                End If
                                If ShouldRecover = False Then
                                    If ex Is Nothing = False Then
                                        Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex) 'eventlog
                                    Else
                                        Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query) 'eventlog
                                    End If
                                End If
                            End If
                        End If

                    End Try 'try

                Loop 'Until success = true

            Catch ex As SqlException
                Throw ex
            End Try

            ' Copy duplicates the schema and rows into a table that belongs to no DataSet, so the
            ' table returned is not tied to the one Fill created. The name is set explicitly so a
            ' placeholder still reads 'Nothing'.
            DTCopy = DT.Copy()
            DTCopy.TableName = DT.TableName

            Try
                DT.Dispose()
                DT = Nothing
            Catch ex As Exception

            End Try

            Return DTCopy

        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Works like SqlGetDataTable, but first runs the query as SELECT ... INTO a session temp
    ''' table. It then reads that table back with OrderBy appended and drops the table in the same
    ''' batch. The ByRef reconnect rule and the message-based retries are the same as in
    ''' SqlGetDataTable.
    ''' </summary>
    Friend Function SqlGetDataTableUsingTempTable(ByRef Connection As SqlConnection, _
                                    ByVal Query As String, _
                                    ByVal OrderBy As String) As DataTable

        If Connection Is Nothing = False Then
            If Connection.State <> ConnectionState.Open Then
                Dim ConnectionString As String = Connection.ConnectionString
                Dim Database As String = Connection.Database
                Try
                    Connection.Dispose()
                    Connection = Nothing
                Catch ex As Exception

                End Try
                Try
                    Connection = New SqlConnection(ConnectionString)
                    Connection.Open()
                    Connection.ChangeDatabase(Database)
                Catch ex As Exception

                End Try
            End If

            Dim DT As DataTable = Nothing
            Dim DTCopy As DataTable

            ' A # prefix makes a session-local temp table. The SELECT below must run on the same
            ' connection that created it, and drops the table once its rows are read.
            Dim TempTable As String = "#SQLTMP" & GRand(1000000, 9999999)

            ' String.Replace is ordinal and case-sensitive and changes every match, so only an
            ' uppercase ' FROM ' with a space on each side is rewritten. For example, 'SELECT Id
            ' FROM Orders' becomes 'SELECT Id INTO #SQLTMP4821937 FROM Orders'.
            Query = Query.Replace(" FROM ", " INTO " & TempTable & " FROM ")

            Try
                Dim Success As Boolean = False
                Dim AttemptNum As Integer = 0
                Dim SqlCom As SqlCommand
                Dim SqlDatAdapt As SqlDataAdapter
                Dim TempDataset As DataSet

                ' Each retry reruns both the SELECT INTO and the SELECT, so a reconnect rebuilds
                ' the temp table in the new session. One left by an earlier attempt in the same
                ' session is dropped first.
                Do Until Success = True
                    Try
                        ' The guard looks in tempdb, where session temp tables live, and DROP runs
                        ' only when a table of that name exists.
                        SqlCom = New SqlCommand("IF OBJECT_ID('tempdb.." & TempTable & "') IS NOT NULL DROP TABLE " & TempTable & "; " & Query, Connection)
                        SqlCom.CommandTimeout = 0
                        SqlCom.ExecuteNonQuery()
                        SqlCom.Dispose()

                        ' OrderBy is trimmed and appended as given, so 'ORDER BY Name' gives
                        ' 'SELECT * FROM #SQLTMP4821937 ORDER BY Name; DROP TABLE #SQLTMP4821937'.
                        ' The DROP returns no result set, so Tables(0) holds the selected rows.
                        SqlCom = New SqlCommand("SELECT * FROM " & TempTable & " " & OrderBy.Trim & "; DROP TABLE " & TempTable, Connection)
                        SqlCom.CommandTimeout = 0

                        SqlDatAdapt = New SqlDataAdapter(SqlCom)
                        TempDataset = New DataSet("Data")
                        SqlDatAdapt.Fill(TempDataset)
                        DT = TempDataset.Tables(0)
                        Try
                            SqlCom.Dispose()
                            SqlCom = Nothing
                            SqlDatAdapt.Dispose()
                            SqlDatAdapt = Nothing

                        Catch ex As Exception

                        End Try
                        Success = True
                    Catch ex As Exception
                        AttemptNum += 1

                        ' Lock and open-reader errors pause for up to 500 ms and then rerun both
                        ' statements on the same connection.
                        If IsInStr(ex.Message, "lock") Or IsInStr(ex.Message, "already open datareader") Then
                            Thread.Sleep(GRand(0, 500))

                        ElseIf IsInStr(ex.Message, "internal connection") Or IsInStr(ex.Message, "open and available") Then
                            ' The caller's connection is replaced by one with the same connection
                            ' string and database, and the next pass builds the temp table again
                            ' in the new session.
                            Dim ConnectionString As String = Connection.ConnectionString
                            Dim Database As String = Connection.Database
                            Try
                                Connection.Dispose()
                                Connection = Nothing
                            Catch ex2 As Exception

                            End Try
                            Try
                                Connection = New SqlConnection(ConnectionString)
                                Connection.Open()
                                Connection.ChangeDatabase(Database)
                            Catch ex2 As Exception
                                ' A connection that can't be opened again counts toward the limit.
                                If AttemptNum >= 30 Then Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex2) 'eventlog
                            End Try

                        ElseIf IsInStr(ex.Message, "ConnectionString property") Then 'Need to cache the SQLConnection's ConnString when we create the connection.

                        Else
                            ' The limit of 30 counts every earlier failure, including lock and
                            ' reconnect retries.
                            If AttemptNum >= 30 Then
                                Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex) 'eventlog
                            Else
                                'This code will run to prevent no table index exceptions in the event that this occurrence is normal
                                Dim ShouldRecover As Boolean = False
                                If ex.InnerException Is Nothing = False Then
                                    If IsInStr(ex.InnerException.Message, "Cannot find table 0") Then
                                        ShouldRecover = True
                                        DT = New DataTable
                                        DT.TableName = "Nothing"
                                    End If
                                End If
                                If ShouldRecover = False Then
                                    If ex Is Nothing = False Then
                                        Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query, ex) 'eventlog
                                    Else
                                        Throw New Exception("Error performing query.  Query used was:" & vbCrLf & Query) 'eventlog
                                    End If
                                End If
                            End If
                        End If

                    End Try 'try

                Loop 'Until success = true

            Catch ex As SqlException
                Throw ex
            End Try

            ' As in SqlGetDataTable, a detached copy is returned and the original table is
            ' disposed.
            DTCopy = DT.Copy()
            DTCopy.TableName = DT.TableName

            Try
                DT.Dispose()
                DT = Nothing
            Catch ex As Exception

            End Try

            Return DTCopy

        Else
            Return Nothing
        End If


    End Function

End Module
