Imports System.Reflection
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the test database in the SQL Server stand-in's data folder, its
''' attachment store, Form1 worked through its controls, and the message boxes answered.
''' </summary>
Friend Module Harness

    Friend Const Server As String = "localhost\ACT7"
    Friend Const TestDatabase As String = "OADTest"
    ' The stand-in's data folder, as README and .ci/run start it.
    Friend ReadOnly DataFolder As String = If(Environment.GetEnvironmentVariable("OAD_SQL_DATA"), Path.Combine(Path.GetTempPath(), "oad-sqldata"))
    Friend ReadOnly Store As String = Path.Combine(Path.GetTempPath(), "oad-store")
    Friend ReadOnly Attachments As String = Path.Combine(Store, "Attachments")
    Friend ReadOnly Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

    ' How the message boxes are answered; Reset sets it back to No.
    Friend Answer As DialogResult = DialogResult.No

    ' The captions of the message boxes answered since the last Reset, in order.
    Friend ReadOnly Prompts As New List(Of String)

    Sub New()
        ' Every message box is answered with Answer (an OK box simply closes), from whichever thread it is on.
        Dim Answerer As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(50)
                    Try
                        For Each Box As Form In Application.OpenForms.Cast(Of Form).ToArray().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                            SyncLock Prompts
                                If Box.Tag Is Nothing Then Prompts.Add(Box.Text)
                            End SyncLock
                            Box.Tag = "answered"
                            Box.BeginInvoke(Sub() Box.DialogResult = Answer)
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                Loop
            End Sub) With {.IsBackground = True}
        Answerer.Start()
    End Sub

    Friend Function PromptsSeen() As String()
        SyncLock Prompts
            Return Prompts.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' A fresh test database and store. The store holds the named files "a.pdf", "O'Neil.pdf",
    ''' "REPORT.PDF" (named in lower case) and "Sub/Contract.pdf" (named "Sub\Contract.pdf" under
    ''' history 4), and the unnamed "orphan.txt" and "Empty/orphan2.txt".
    ''' History 2's attachment "gone.pdf" has no file; history 3 (type 0) is no candidate.
    ''' </summary>
    Friend Sub Reset()
        SyncLock Prompts
            Prompts.Clear()
        End SyncLock
        Answer = DialogResult.No
        Directory.CreateDirectory(DataFolder)
        For Each Database As String In Directory.GetFiles(DataFolder, "*.db")
            File.Delete(Database)
        Next
        If Directory.Exists(Store) Then Directory.Delete(Store, True)
        Directory.CreateDirectory(Path.Combine(Attachments, "Empty"))
        Directory.CreateDirectory(Path.Combine(Attachments, "Sub"))
        For Each Name As String In {"a.pdf", "O'Neil.pdf", "REPORT.PDF", Path.Combine("Sub", "Contract.pdf"), "orphan.txt", Path.Combine("Empty", "orphan2.txt")}
            File.WriteAllText(Path.Combine(Attachments, Name), Name)
        Next
        For Each Log As String In Directory.GetFiles(Directory.CreateDirectory(Desktop).FullName, TestDatabase & "_*.txt")
            File.Delete(Log)
        Next

        RunSql("CREATE TABLE CTL_DBCONFIG (SECTION TEXT, NAME TEXT, CONFIGVALUE TEXT);" &
               "CREATE TABLE TBL_HISTORY (HISTORYID INTEGER PRIMARY KEY, HISTORYTYPEID INTEGER);" &
               "CREATE TABLE TBL_ATTACHMENT (HISTORYID INTEGER, FILENAME TEXT, DISPLAYNAME TEXT);" &
               "CREATE TRIGGER TBL_HISTORY_DELETE AFTER DELETE ON TBL_HISTORY BEGIN DELETE FROM TBL_ATTACHMENT WHERE HISTORYID = old.HISTORYID; END;" &
               "INSERT INTO CTL_DBCONFIG VALUES ('DATASTORE', 'ROOT', @Store);" &
               "INSERT INTO TBL_HISTORY VALUES (1, -1), (2, -1), (3, 0), (4, -1), (5, -1);" &
               "INSERT INTO TBL_ATTACHMENT VALUES (1, 'a.pdf', NULL), (2, 'gone.pdf', 'Gone'), (3, 'gone3.pdf', NULL), (4, 'Sub\Contract.pdf', NULL), (4, 'O''Neil.pdf', NULL), (5, 'report.pdf', NULL);")
        RunSql("", "Archive")
    End Sub

    ''' <summary>Runs SQL on a stand-in database's SQLite file directly.</summary>
    Friend Function RunSql(ByVal Text As String, Optional ByVal Database As String = TestDatabase) As DataTable
        Using Connection As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Database & ".db"))
            Connection.Open()
            Using Command As New SqliteCommand(Text, Connection)
                Command.Parameters.AddWithValue("@Store", Store)
                Dim Table As New DataTable
                If Text <> "" Then Table.Load(Command.ExecuteReader())
                Return Table
            End Using
        End Using
    End Function

    Friend Function Column(ByVal Query As String) As String()
        Return RunSql(Query).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ''' <summary>Form1 with its window made, as the program has it after Form1_Load.</summary>
    Friend Function NewForm() As Form1
        Dim Form As New Form1
        Dim Handle As IntPtr = Form.Handle
        Return Form
    End Function

    ''' <summary>A click, as the button raises it.</summary>
    Friend Sub Click(ByVal Button As Button)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Button, {EventArgs.Empty})
    End Sub

    Friend Sub Connect(ByVal Form As Form1, Optional ByVal Database As String = TestDatabase)
        Form.txtServer.Text = Server
        Click(Form.cmdConnect)
        If Database <> "" Then Form.cboDatabase.SelectedItem = Database
    End Sub

    ''' <summary>Connects to the test database, checks the chosen passes and clicks OK.</summary>
    Friend Sub StartPasses(ByVal Form As Form1, ByVal Orphans As Boolean, ByVal Documents As Boolean)
        Connect(Form)
        Form.chkDeleteOrphanedAttachments.Checked = Orphans
        Form.chkDeleteDocumentsNoAttachment.Checked = Documents
        Click(Form.cmdOK)
    End Sub

    ''' <summary>Works the window's messages until Condition holds.</summary>
    Friend Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 60)
        Dim Until As Date = Now.AddSeconds(Seconds)
        While Not Condition()
            If Now > Until Then Throw New TimeoutException("Condition not met in " & Seconds & " s; prompts: " & String.Join(", ", PromptsSeen()))
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Friend Function Connection(ByVal Form As Form1) As SqlClient.SqlConnection
        Return GetType(Form1).GetField("MyConn", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    Friend Function Remaining() As String()
        Return Directory.GetFiles(Attachments, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(Attachments.Length + 1)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

End Module
