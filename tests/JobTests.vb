Imports System.Threading

''' <summary>
''' One test a job of the window, against the SQL Server stand-in. All but the start begin behind
''' the licence check: Form1 is made and worked without running Form1_Load.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts from Reset's fresh database,
    ''' fresh store, empty prompts and No answer.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub StartRefusesWhenUnregisteredAndEndsTheApplication()
        ' The program's entry point runs on a thread of its own. The stub's Registration is never
        ' registered, so the start should show its boxes, which the Harness answerer closes, and
        ' then end, letting Join return True.
        Dim Start As New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
        Start.Start()
        Assert.True(Start.Join(TimeSpan.FromSeconds(90)), "the application did not end")
        Assert.Equal({"Orphaned Attachment Deleter", "Orphaned Attachment Deleter Not Registered"}, PromptsSeen())
    End Sub

    <Fact>
    Public Sub ConnectListsTheUserDatabasesSorted()
        RunSql("", "ActEmailMessageStore")
        Using Form As Form1 = NewForm()
            Connect(Form, "")
            Assert.Equal({"Archive", TestDatabase}, Form.cboDatabase.Items.Cast(Of String).ToArray())
            Assert.True(Form.cboDatabase.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWithAWrongSaPasswordLeavesTheListEmpty()
        OrphanedAttachmentDeleter.My.MySettings.Default("SAPassword") = "wrong"
        Try
            Using Form As Form1 = NewForm()
                Connect(Form, "")
                Assert.Empty(Form.cboDatabase.Items)
                ' Connection reads the form's private MyConn field, so Nothing means the form kept
                ' no connection after the failed login.
                Assert.Null(Connection(Form))
            End Using
        Finally
            OrphanedAttachmentDeleter.My.MySettings.Default.Reload()
        End Try
    End Sub

    <Fact>
    Public Sub ChoosingADatabaseSwitchesTheConnection()
        Using Form As Form1 = NewForm()
            Connect(Form, "Archive")
            Assert.Equal("Archive", Connection(Form).Database)
            ' Selecting another item, with no click, must move MyConn to that database.
            Form.cboDatabase.SelectedItem = TestDatabase
            Assert.Equal(TestDatabase, Connection(Form).Database)
        End Using
    End Sub

    <Fact>
    Public Sub OrphanPassDeletesTheUnnamedFilesAndEmptiedFolders()
        Using Form As Form1 = NewForm()
            StartPasses(Form, True, False)
            WaitFor(Function() PromptsSeen().Length > 0)

            ' Of Reset's six files, only the two that no attachment names are gone. REPORT.PDF
            ' matches its lower-case name and Sub/Contract.pdf its backslash name. The ordinal
            ' sort puts upper case before lower.
            Assert.Equal({"O'Neil.pdf", "REPORT.PDF", "Sub/Contract.pdf", "a.pdf"}, Remaining())
            ' Empty held only orphan2.txt, so the folder goes with it.
            Assert.False(Directory.Exists(Path.Combine(Attachments, "Empty")))
            Assert.Contains("Successfully Deleted 2 Files", File.ReadAllText(Path.Combine(Desktop, TestDatabase & "_DeletedFiles.txt")))
            Assert.Equal({"View Log File?"}, PromptsSeen())
            Assert.Equal("Processing Complete", Form.lblStatus.Text)
            Assert.True(Form.cmdOK.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentPassDeletesTheHistoryOfAttachmentsWithNoFile()
        Using Form As Form1 = NewForm()
            StartPasses(Form, False, True)
            WaitFor(Function() Form.cmdCancel.Text = "&Close")

            ' History 2 goes because gone.pdf has no file, and Reset's trigger removes its
            ' attachment row. History 3 stays because type 0 is no candidate, even though
            ' gone3.pdf is missing too.
            Assert.Equal({"1", "3", "4", "5"}, Column("SELECT HISTORYID FROM TBL_HISTORY ORDER BY HISTORYID"))
            Assert.Equal({"1", "3", "4", "4", "5"}, Column("SELECT HISTORYID FROM TBL_ATTACHMENT ORDER BY HISTORYID"))
            ' This pass removes no file from the store.
            Assert.Equal(6, Remaining().Length)
            Assert.Contains("gone.pdf Document Deleted Successfully", File.ReadAllText(Path.Combine(Desktop, TestDatabase & "_DeletedDocuments.txt")))
            Assert.False(File.Exists(Path.Combine(Desktop, TestDatabase & "_DocumentDeletionErrors.txt")))
            Assert.Equal({"View Log File?"}, PromptsSeen())
        End Using
    End Sub

    <Fact>
    Public Sub BothPassesRunInOneRunWithOnePrompt()
        Using Form As Form1 = NewForm()
            StartPasses(Form, True, True)
            WaitFor(Function() Form.cmdCancel.Text = "&Close")

            Assert.Equal({"O'Neil.pdf", "REPORT.PDF", "Sub/Contract.pdf", "a.pdf"}, Remaining())
            Assert.Equal({"1", "3", "4", "5"}, Column("SELECT HISTORYID FROM TBL_HISTORY ORDER BY HISTORYID"))
            Assert.True(File.Exists(Path.Combine(Desktop, TestDatabase & "_DeletedFiles.txt")))
            Assert.True(File.Exists(Path.Combine(Desktop, TestDatabase & "_DeletedDocuments.txt")))
            ' Two logs give one prompt, with the plural caption.
            Assert.Equal({"View Log Files?"}, PromptsSeen())
        End Using
    End Sub

    <Fact>
    Public Sub AnsweringYesOpensEachLogInTheViewer()
        ' A recording viewer, first on PATH: it writes each path that it is asked to open.
        Dim Viewer As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "oad-viewer")).FullName
        Dim Opened As String = Path.Combine(Viewer, "opened.txt")
        File.Delete(Opened)
        ' The script appends its first argument to opened.txt, so two lines there mean both logs
        ' were opened.
        File.WriteAllText(Path.Combine(Viewer, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opened & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(Viewer, "xdg-open") & """").WaitForExit()
        Dim SearchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Viewer & Path.PathSeparator & SearchPath)
        ' Yes answers the View Log Files? box; the next test's Reset sets No again.
        Answer = DialogResult.Yes
        Try
            Using Form As Form1 = NewForm()
                StartPasses(Form, True, True)
                WaitFor(Function() Form.cmdCancel.Text = "&Close")
                WaitFor(Function() File.Exists(Opened) AndAlso File.ReadAllLines(Opened).Length = 2)

                ' The lines are sorted so that the check does not depend on the order in which the
                ' logs were opened.
                Assert.Equal({Path.Combine(Desktop, TestDatabase & "_DeletedDocuments.txt"), Path.Combine(Desktop, TestDatabase & "_DeletedFiles.txt")}, File.ReadAllLines(Opened).OrderBy(Function(f) f, StringComparer.Ordinal))
                Assert.Equal({"View Log Files?"}, PromptsSeen())
                Assert.Equal("Processing Complete", Form.lblStatus.Text)
            End Using
        Finally
            ' PATH is shared by the whole process, so it is restored even when an assertion fails.
            Environment.SetEnvironmentVariable("PATH", SearchPath)
        End Try
    End Sub

    <Fact>
    Public Sub OkWithNoOptionSaysSoAndEnablesTheControlsAgain()
        Using Form As Form1 = NewForm()
            Connect(Form)
            Click(Form.cmdOK)

            Assert.Equal({"No Option Selected"}, PromptsSeen())
            Assert.True(Form.cmdOK.Enabled AndAlso Form.txtServer.Enabled AndAlso Form.cboDatabase.Enabled AndAlso Form.chkDeleteOrphanedAttachments.Enabled)
            ' No file is touched when no pass runs.
            Assert.Equal(6, Remaining().Length)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsThePassAndClosesTheWindow()
        ' The form is not in a Using block, because the test expects Cancel itself to dispose it.
        Dim Form As Form1 = NewForm()
        StartPasses(Form, True, False)
        ' The pass rests a moment after listing the files, before its next check.
        WaitFor(Function() Form.lblStatus.Text = "Loading Attachment Files..." AndAlso Form.lblCount.Text = "1 of 1")
        Click(Form.cmdCancel)
        ' The wait covers the pass's rest, so the checks below see what the pass does after it.
        Thread.Sleep(1500)

        Assert.True(Form.IsDisposed)
        ' Cancel came before any deletion, so all six files remain and no log was written.
        Assert.Equal(6, Remaining().Length)
        Assert.False(File.Exists(Path.Combine(Desktop, TestDatabase & "_DeletedFiles.txt")))
        Assert.Empty(PromptsSeen())

        ' Cancel, or the window's close box, during the rest after the log is written, with no
        ' check before the next update.
        For Each Closing As Action(Of Form1) In {Sub(f As Form1) Click(f.cmdCancel), Sub(f As Form1) f.Close()}
            ' Each way of closing starts again from a fresh database and store.
            Reset()
            Form = NewForm()
            StartPasses(Form, True, False)
            WaitFor(Function() Form.lblStatus.Text = "Writing Logs..." AndAlso Form.lblCount.Text = "1 of 1")
            Closing(Form)
            Thread.Sleep(1500)

            Assert.True(Form.IsDisposed)
            ' The log was written before the rest, so it stays, but the View Log File? box never
            ' appears.
            Assert.True(File.Exists(Path.Combine(Desktop, TestDatabase & "_DeletedFiles.txt")))
            Assert.Empty(PromptsSeen())
        Next
    End Sub

End Class
