''' <summary>
''' The rules and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each Fact, so Reset runs once before every
    ''' test here.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub SqlGetDataTableGivesNothingWithoutAConnectionAndThrowsOnAFailingQuery()
        Assert.Null(SQL.SqlGetDataTable(Nothing, "SELECT * FROM TBL_ATTACHMENT"))

        Dim Connection As SqlClient.SqlConnection = GetSAPass.GetConn(Server, 10)
        Connection.ChangeDatabase(TestDatabase)
        ' ThrowsAny accepts any exception type, so the next two lines pin down how the error is
        ' wrapped: a fixed message prefix and an inner SqlException.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() SQL.SqlGetDataTable(Connection, "SELECT * FROM TBL_MISSING"))
        Assert.StartsWith("Error performing query.", ex.Message)
        Assert.IsType(Of SqlClient.SqlException)(ex.InnerException)
        ' The same connection still answers a valid query after a failed one, and returns all six
        ' rows of TBL_ATTACHMENT.
        Assert.Equal(6, SQL.SqlGetDataTable(Connection, "SELECT * FROM TBL_ATTACHMENT").Rows.Count)

        ' A connection with no string, and a server that can't be reached again: the retries end.
        For Each Query As Func(Of DataTable) In {Function() SQL.SqlGetDataTable(New SqlClient.SqlConnection(), "SELECT * FROM TBL_ATTACHMENT"),
                                                 Function() SQL.SqlGetDataTableUsingTempTable(New SqlClient.SqlConnection("Server=localhost,1;Connect Timeout=1"), "SELECT * FROM TBL_ATTACHMENT", "")}
            ' Running each query on a task lets the test limit how long it waits, so a query that
            ' kept retrying could not hang the test.
            Dim Attempt As Task = Task.Run(Query)
            ' WaitOne returns False once 30 seconds pass without the task ending, and the test
            ' then fails with this message.
            Assert.True(CType(Attempt, IAsyncResult).AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(30)), "the query is still being retried")
            ' Task.Exception is an AggregateException, so its InnerException is the error that the
            ' query threw.
            Assert.StartsWith("Error performing query.", Attempt.Exception.InnerException.Message)
        Next
    End Sub

    <Fact>
    Public Sub GStrTurnsDBNullAndNothingToEmptyAndBytesToTextWithoutNuls()
        Assert.Equal("", SQL.GStr(DBNull.Value))
        Assert.Equal("", SQL.GStr(Nothing))
        ' The bytes 65, 0, 66 are A, a NUL and B; the NUL is dropped, which leaves "AB".
        Assert.Equal("AB", SQL.GStr(New Byte() {65, 0, 66}))
        Assert.Equal("12", SQL.GStr(12))
    End Sub

    <Fact>
    Public Sub SQLGetFieldGivesAnEmptyStringWhenNoRowMatches()
        Dim Connection As SqlClient.SqlConnection = GetSAPass.GetConn(Server, 10)
        Connection.ChangeDatabase(TestDatabase)

        Assert.Equal("a.pdf", SQL.SQLGetField(Connection, "TBL_ATTACHMENT", "FILENAME", "WHERE HISTORYID = 1"))
        Assert.Equal("", SQL.SQLGetField(Connection, "TBL_ATTACHMENT", "FILENAME", "WHERE HISTORYID = 99"))
        ' This overload takes a whole SELECT and the field to read from it, and it also gives an
        ' empty string when no row matches.
        Assert.Equal("", SQL.SQLGetField(Connection, "FILENAME", "SELECT FILENAME FROM TBL_ATTACHMENT WHERE HISTORYID = 99"))
    End Sub

    <Fact>
    Public Sub AnUpdateIsKeyedOnTheWholePrimaryKeyAndCountsACaseChange()
        RunSql("CREATE TABLE TBL_CONTACT (A INTEGER, B INTEGER, NAME TEXT, PRIMARY KEY (A, B))")
        Dim Table As New DataTable
        Table.Columns.Add("A", GetType(Integer))
        Table.Columns.Add("B", GetType(Integer))
        Table.Columns.Add("NAME", GetType(String))
        Dim Original As DataRow = Table.Rows.Add(1, 2, "abc")
        ' AcceptChanges leaves Original with no pending edit.
        Table.AcceptChanges()
        ' Updated is never added to the table; it only carries the new values.
        Dim Updated As DataRow = Table.NewRow()
        Updated.ItemArray = {1, 2, "ABC"}
        Dim Password As String = OrphanedAttachmentDeleter.My.MySettings.Default.SAPassword

        ' Only NAME differs, and only by case ("abc" becomes "ABC"), yet it is still written to
        ' SET; the WHERE clause uses both key columns, A and B, with their values quoted.
        Assert.Equal("UPDATE [TBL_CONTACT] SET [NAME] = 'ABC' WHERE [A] = '1' AND [B] = '2'", SQL.SQLGetInsertUpdateCommand("TBL_CONTACT", Original, Updated, Server, TestDatabase, "sa", Password))

        ' A table with no primary key: no key is found, and no UPDATE without its WHERE is given.
        Dim Connection As SqlClient.SqlConnection = GetSAPass.GetConn(Server, 10)
        Connection.ChangeDatabase(TestDatabase)
        Assert.Null(SQL.SQLGetPrimaryKey(Connection, "TBL_ATTACHMENT"))
        Assert.Equal("", SQL.SQLGetInsertUpdateCommand("TBL_ATTACHMENT", Original, Updated, Server, TestDatabase, "sa", Password))
    End Sub

    <Fact>
    Public Sub AFailedDocumentDeletionIsLoggedAsAnErrorAndTheRestGoesOn()
        ' The trigger blocks only the deletion of history 2, and history 6 is added with the
        ' attachment gone6.pdf.
        RunSql("CREATE TRIGGER TBL_HISTORY_KEEP BEFORE DELETE ON TBL_HISTORY WHEN old.HISTORYID = 2 BEGIN SELECT RAISE(ABORT, 'history 2 is kept'); END;" &
               "INSERT INTO TBL_HISTORY VALUES (6, -1); INSERT INTO TBL_ATTACHMENT VALUES (6, 'gone6.pdf', NULL);")
        Using Form As Form1 = NewForm()
            StartPasses(Form, False, True)
            ' The run is over once the Cancel button's caption reads "&Close".
            WaitFor(Function() Form.cmdCancel.Text = "&Close")

            ' History 6 is removed, while history 2, whose deletion the trigger blocked, is still
            ' there.
            Assert.Equal({"1", "2", "3", "4", "5"}, Column("SELECT HISTORYID FROM TBL_HISTORY ORDER BY HISTORYID"))
            Assert.Contains("Error deleting Document gone.pdf.  Error returned was", File.ReadAllText(Path.Combine(Desktop, TestDatabase & "_DocumentDeletionErrors.txt")))
            ' The summary log counts the one document that could not be deleted.
            Assert.Contains("Failed to Delete 1 Documents", File.ReadAllText(Path.Combine(Desktop, TestDatabase & "_DeletedDocuments.txt")))
            ' Apart from the offer to view the logs, no prompt appears, so the pass went on after
            ' the failure.
            Assert.Equal({"View Log Files?"}, PromptsSeen())
        End Using
    End Sub

    <Fact>
    Public Sub AFailingPassSaysSoAndEnablesTheControlsAgain()
        ' Removing the attachments folder makes the pass fail.
        Directory.Delete(Attachments, True)
        Using Form As Form1 = NewForm()
            StartPasses(Form, True, True)
            ' The last control that the run enables again.
            WaitFor(Function() Form.chkDeleteOrphanedAttachments.Enabled)

            Assert.Equal({"Processing Error"}, PromptsSeen())
            ' The OK button, the server box and the database list are all enabled again after the
            ' failure.
            Assert.True(Form.cmdOK.Enabled AndAlso Form.txtServer.Enabled AndAlso Form.cboDatabase.Enabled)
            ' No history row was deleted.
            Assert.Equal(5, Column("SELECT HISTORYID FROM TBL_HISTORY").Length)
        End Using
    End Sub

End Class
