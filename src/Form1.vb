' A Windows Forms tool that checks a registration on load, connects to a SQL Server instance,
' lists its databases, and on OK runs one or two cleanup passes on a background thread. The orphan
' pass deletes files under the database's Attachments folder that have no matching FILENAME row in
' TBL_ATTACHMENT. The documents pass deletes TBL_HISTORY rows whose attachment file name is not
' found on disk. Both passes share MyConn, the two StringBuilder logs and the ExitThread flag, and
' they reach the UI only through the Invoke helpers. Each pass writes its logs to the desktop, and
' the last pass to run re-enables the controls and offers to open the logs. Option Compare Text
' makes every = and <> between strings in this file ignore case.
Option Compare Text

Imports System.Web
Imports RallaNix
Imports System.Data.SqlClient
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Set only by ConnectToSQL, and only once a connection is open; it is Nothing before any
    ''' connection succeeds or after one fails. The UI thread and the worker thread both use this
    ''' one connection.
    ''' </summary>
    Dim MyConn As SqlConnection = Nothing
    ''' <summary>
    ''' These two flags mirror the check boxes and are what Worker reads; the boxes are disabled
    ''' during a run, so the flags cannot change mid-run.
    ''' </summary>
    Dim boolDeleteDocumentsNoAttachment As Boolean = False
    Dim boolDeleteOrphanedAttachments As Boolean = False
    ''' <summary>
    ''' Each log builder is replaced at the start of a run, and again at the start of the documents
    ''' pass, so each log file holds only its own pass's entries.
    ''' </summary>
    Dim sbChangeLog As New System.Text.StringBuilder
    Dim objChangeLogLock As New Object
    Dim sbErrorLog As New System.Text.StringBuilder
    Dim objErrorLogLock As New Object
    ''' <summary>
    ''' Set by cmdCancel_Click and cleared by cmdOK_Click; both passes check it between stages and
    ''' per item and return without writing logs when it is set.
    ''' </summary>
    Dim ExitThread As Boolean = False
    ''' <summary>
    ''' These four paths are cleared for each run and set only when the matching file is written, so
    ''' a non-empty value means that file was produced by the current run. The final log prompt
    ''' chooses its branch from them.
    ''' </summary>
    Dim strOrphanedAttachmentsLogPath As String = ""
    Dim strDocumentsNoAttachmentLogPath As String = ""
    Dim strOrphanedAttachmentsErrorLogPath As String = ""
    Dim strDocumentsNoAttachmentErrorLogPath As String = ""
    ''' <summary>
    ''' boolACCAdminPack takes precedence over boolSerial in Form1_Load; with both False no licence
    ''' check runs at all.
    ''' </summary>
    Dim boolSerial As Boolean = True
    Dim boolACCAdminPack As Boolean = False
    ''' <summary>
    ''' Highest allowed major version; the 99 default is replaced by the verify dialog's value on
    ''' the admin-pack path.
    ''' </summary>
    Dim MaxVersion As Integer = 99

    ''' <summary>
    ''' Runs one licence path, sets the default server name and then tries to connect, so the
    ''' database list is filled on start when the local instance answers.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Check for License
        Dim strApplicationName As String = "Orphaned Attachment Deleter"
        Dim strApplicationShortName As String = "OrphanedAttachmentDeleter"
        Dim MyProduct As Registration.ProductEnum = Registration.ProductEnum.OrphanedAttachmentDeleter

        ' Admin-pack path: the dialog must return OK, and the installed major version must not
        ' exceed the limit it reports.
        If boolACCAdminPack = True Then
            Dim frmVerify As New frmSelvaLix(strApplicationShortName)
            frmVerify.AlwaysPrompt = True
            If frmVerify.ShowDialog = Windows.Forms.DialogResult.OK Then
                MaxVersion = frmVerify.MaxVer

                Try
                    If ACTGetVersion.Major > MaxVersion Then
                        MsgBox("Your ACC Admin Pack account is limited to ACT! version " & MaxVersion & " and below, however this machine has version " & ACTGetVersion.Major & " installed.  Please contact service@vendor.example to upgrade your account.", MsgBoxStyle.Critical, "Upgrade Required")
                        System.Windows.Forms.Application.Exit()
                        Me.Close()
                    End If
                Catch ex As Exception

                End Try
            Else
                System.Windows.Forms.Application.Exit()
                Me.Close()
            End If
        Else
            ' Serial path: an unregistered first check shows the no-trial screen, and only the
            ' later check below can end the application.
            If boolSerial = True Then
                'If dr1 license is found, do not require registration
                Dim MyRegistration1 As New Registration("Software\Keystroke\" & strApplicationShortName, strApplicationName, "http://www.vendor.example/products", Registration.RegistryHive.CURRENT_USER, MyProduct)
                If MyRegistration1.IsRegistered = False Then
                    MyRegistration1.ShowDR1NoTrialScreen()
                End If
                MyRegistration1 = Nothing

                ' The check is repeated on a new instance after the no-trial screen. Only this second
                ' result decides whether the application exits.
                Dim MyRegistration As New Registration("Software\Keystroke\" & strApplicationShortName, strApplicationName, "http://www.vendor.example/products", Registration.RegistryHive.CURRENT_USER, MyProduct)

                If MyRegistration.IsRegistered = False Then
                    MsgBox(strApplicationName & " must be registered before use.  Please contact service@vendor.example for information regarding how to purchase a license.", MsgBoxStyle.Critical, strApplicationName & " Not Registered")

                    System.Windows.Forms.Application.Exit()
                    Me.Close()
                End If
            End If
        End If

        ' The default server is the machine name upper-cased plus a fixed named instance, so a
        ' machine named pc01 gives "PC01\ACT7".
        txtServer.Text = System.Environment.MachineName.ToUpper & "\ACT7"

        'Connect to local server on load by default
        ConnectToSQL(txtServer.Text)
    End Sub
    Friend Function ACTGetVersion() As Version
        Dim verACTVersion As New Version(0, 0, 0, 0)
        Try
            Try
                ' On 64-bit Windows a 32-bit install writes under Wow6432Node, so the Wow6432Node key
                ' is tried when this one fails.
                verACTVersion = New Version(ReadRegStr(RegistryHive.LocalMachine, "Software\ACT\Act7Updater", "LastAppliedUpdateVersion"))
            Catch ex As Exception
                ' Version's constructor throws on an empty or malformed string, so a missing or
                ' bad first value also falls through to this key; if this one throws too, the
                ' outer Catch leaves 0.0.0.0.
                verACTVersion = New Version(ReadRegStr(RegistryHive.LocalMachine, "Software\Wow6432Node\ACT\ACT7Updater", "LastAppliedUpdateVersion"))
            End Try
        Catch ex As Exception

        End Try

        ' A major of 0 means neither registry value produced a version, so the install folder is
        ' checked next.
        If verACTVersion.Major = 0 Then
            Try
                Dim strInstallPath As String = ""
                Try
                    strInstallPath = ReadRegStr(RegistryHive.LocalMachine, "Software\ACT\Install", "InstallPath")
                Catch ex As Exception
                    Try
                        strInstallPath = ReadRegStr(RegistryHive.LocalMachine, "Software\Wow6432Node\ACT\Install", "InstallPath")
                    Catch ex2 As Exception

                    End Try
                End Try


                ' Because of Option Compare Text this is an ordinary string test; when neither
                ' InstallPath key could be read, a fixed default folder is used.
                If strInstallPath = "" Then strInstallPath = "C:\Program Files (x86)\ACT\Act for Windows"

                ' Act!.exe is tried before ActSage.exe. A FileVersion that Version cannot parse
                ' throws, and the Catch below keeps the result at 0.0.0.0.
                If System.IO.File.Exists(SafePath(strInstallPath & "\Act!.exe")) Then
                    Dim strACTInstallPath As String = SafePath(strInstallPath & "\Act!.exe")
                    verACTVersion = New Version(FileVersionInfo.GetVersionInfo(strACTInstallPath).FileVersion)
                ElseIf System.IO.File.Exists(SafePath(strInstallPath & "\ActSage.exe")) Then
                    Dim strACTInstallPath As String = SafePath(strInstallPath & "\ActSage.exe")
                    verACTVersion = New Version(FileVersionInfo.GetVersionInfo(strACTInstallPath).FileVersion)
                End If
            Catch ex As Exception

            End Try
        End If

        Return verACTVersion
    End Function
    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click

        ConnectToSQL(txtServer.Text)

    End Sub
    ''' <summary>
    ''' Switches MyConn to a new server and refills the database list. On any failure MyConn becomes
    ''' Nothing and the combo keeps whatever items it had.
    ''' </summary>
    Private Sub ConnectToSQL(ByVal Server As String)
        Try
            ' The connection that MyConn held is closed, whether or not this one opens.
            If MyConn IsNot Nothing Then MyConn.Close()
            Dim Connection As SqlConnection = GetSAPass.GetConn(Server, 10)

            ' GetConn may hand back an open connection, so Open is called only when it is not open
            ' yet.
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            ' MyConn is replaced only after the new connection is confirmed open, and only then is
            ' the list reloaded.
            If Connection.State = ConnectionState.Open Then
                MyConn = Connection
                LoadDatabases()
            End If

        Catch ex As Exception
            MyConn = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Sorting is switched on after AddRange, so the whole list gets sorted at that point. No item
    ''' is selected here; the connection's database changes only when the user picks one.
    ''' </summary>
    Private Sub LoadDatabases()
        'Add the databases to the database combobox and select the first one
        cboDatabase.BeginUpdate()
        cboDatabase.Items.Clear()
        cboDatabase.Items.AddRange(SQL.SQLGetDatabases(MyConn, False))
        cboDatabase.Sorted = True

        cboDatabase.Enabled = True
        cboDatabase.EndUpdate()
    End Sub
    ''' <summary>
    ''' Moves the shared connection to the chosen database, which both passes then query and use to
    ''' name their log files. When MyConn is Nothing the resulting exception is swallowed.
    ''' </summary>
    Private Sub cboDatabase_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDatabase.SelectedIndexChanged
        Try
            If MyConn.State = ConnectionState.Open Then
                MyConn.ChangeDatabase(cboDatabase.SelectedItem)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub chkDeleteOrphanedAttachments_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeleteOrphanedAttachments.CheckedChanged
        boolDeleteOrphanedAttachments = chkDeleteOrphanedAttachments.Checked
    End Sub
    Private Sub chkDeleteDocumentsNoAttachment_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeleteDocumentsNoAttachment.CheckedChanged
        boolDeleteDocumentsNoAttachment = chkDeleteDocumentsNoAttachment.Checked
    End Sub
    ''' <summary>
    ''' Starts a run: clears the logs and log paths, locks the inputs so the flags and connection
    ''' stay fixed, and starts the worker thread. If neither option is chosen it unlocks the inputs
    ''' again and shows a warning.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        sbChangeLog = New System.Text.StringBuilder
        sbErrorLog = New System.Text.StringBuilder

        strOrphanedAttachmentsLogPath = ""
        strDocumentsNoAttachmentLogPath = ""
        strOrphanedAttachmentsErrorLogPath = ""
        strDocumentsNoAttachmentErrorLogPath = ""

        txtServer.Enabled = False
        cmdConnect.Enabled = False
        cboDatabase.Enabled = False
        chkDeleteDocumentsNoAttachment.Enabled = False
        chkDeleteOrphanedAttachments.Enabled = False
        cmdOK.Enabled = False

        ExitThread = False

        If boolDeleteDocumentsNoAttachment = True Or boolDeleteOrphanedAttachments = True Then
            ' A new Thread is a foreground thread by default, so it is stopped through ExitThread
            ' and the Invoke failures caught in Worker, not by the form closing.
            Dim thread As System.Threading.Thread = New System.Threading.Thread(AddressOf Worker)
            thread.Start()
        Else
            txtServer.Enabled = True
            cmdConnect.Enabled = True
            cboDatabase.Enabled = True
            chkDeleteDocumentsNoAttachment.Enabled = True
            chkDeleteOrphanedAttachments.Enabled = True
            cmdOK.Enabled = True
            MsgBox("You must choose at least one of the options.  Please elect to delete orphaned attachments and/or delete documents with no attachment.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "No Option Selected")
        End If

    End Sub

    ''' <summary>
    ''' Runs the orphan pass before the documents pass. An exception escaping either pass ends the
    ''' whole run here.
    ''' </summary>
    Private Sub Worker()
        Try
            If boolDeleteOrphanedAttachments = True Then
                OrphanedAttachmentWorker()
            End If

            If boolDeleteDocumentsNoAttachment = True Then
                DocumentsNoAttachmentWorker()
            End If
        Catch ex As Exception When ExitThread = True Or IsDisposed
            ' Cancel, or the window's own close box, has closed the window, so the run ends at the
            ' first update that finds it gone.
        Catch ex As Exception
            ' A failed query or folder listing ends the run: the user is told and the controls are
            ' enabled again.
            MsgBox("An error was encountered during processing.  Error returned was " & ex.Message, MsgBoxStyle.Critical, "Processing Error")
            EnableDisableControl(cmdOK, True)
            EnableDisableControl(txtServer, True)
            EnableDisableControl(cmdConnect, True)
            EnableDisableControl(cboDatabase, True)
            EnableDisableControl(chkDeleteDocumentsNoAttachment, True)
            EnableDisableControl(chkDeleteOrphanedAttachments, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every file under the Attachments folder whose relative path has no FILENAME row in
    ''' TBL_ATTACHMENT, then removes its folder if that folder is left with no files. It writes the
    ''' desktop logs at the end and finishes the run when the documents pass is not selected.
    ''' </summary>
    Private Sub OrphanedAttachmentWorker()
        AddLog("Deleting Orphaned Attachments in " & MyConn.Database & " on " & MyConn.DataSource)

        ' The Attachments folder sits under the ROOT value stored in CTL_DBCONFIG for the selected
        ' database. An error in this query is not caught in this method and ends the run through
        ' Worker.
        Dim strAttachmentsPath As String = SafePath(GStr(New SqlClient.SqlCommand("SELECT CONFIGVALUE FROM CTL_DBCONFIG WHERE SECTION = 'DATASTORE' AND NAME = 'ROOT'", MyConn).ExecuteScalar) & "\Attachments")

        UpdateStatus("Loading Attachment Files...", 0, 1)
        Dim AttachmentFiles As String() = Nothing

        ' This returns full paths for every file under the root and all subfolders. The prefix is
        ' stripped again when each file is matched.
        AttachmentFiles = IO.Directory.GetFiles(SafePath(strAttachmentsPath & "\"), "*.*", IO.SearchOption.AllDirectories)

        UpdateStatus("Loading Attachment Files...", 1, 1)
        ' Each half-second pause after a stage completes keeps that stage's full progress bar
        ' visible before the next stage resets it.
        System.Threading.Thread.Sleep(500)

        ' Cancelling at any checkpoint leaves without writing logs or re-enabling controls;
        ' cmdCancel_Click has already closed the window.
        If ExitThread = True Then Exit Sub

        UpdateStatus("Loading Attachments Table...", 0, 1)
        ' The whole table is loaded once, so each per-file lookup below runs in memory instead of
        ' querying the server.
        Dim AttachmentTable As DataTable = SQL.SqlGetDataTable(MyConn, "SELECT * FROM TBL_ATTACHMENT")
        UpdateStatus("Loading Attachments Table...", 1, 1)
        System.Threading.Thread.Sleep(500)

        If ExitThread = True Then Exit Sub

        UpdateStatus("Processing Files...", 0, AttachmentFiles.Length)

        Dim intDeleted As Integer = 0
        Dim intFailed As Integer = 0

        For i As Integer = 0 To (AttachmentFiles.Length - 1)
            Try
                ' A failed Invoke is swallowed here so the ExitThread check below decides whether
                ' the loop stops.
                UpdateStatus("Processing Files...", i + 1, AttachmentFiles.Length)
            Catch ex As Exception

            End Try

            Try

                ' Exit Sub inside the Try leaves the method at once, skipping the summary and the
                ' log files.
                If ExitThread = True Then Exit Sub

                Dim strAttachmentFile As String = AttachmentFiles(i)
                ' FILENAME in TBL_ATTACHMENT is matched as a path relative to the Attachments
                ' root. The root prefix is stripped, the platform's separator becomes "\", then
                ' single quotes are doubled for the DataTable.Select filter. For example,
                ' "D:\Store\Attachments\Sub\O'Neil.pdf" becomes the filter FILENAME = 'Sub\O''Neil.pdf'.
                Dim DataRows() As DataRow = AttachmentTable.Select("FILENAME = '" & strAttachmentFile.Replace(SafePath(strAttachmentsPath & "\"), "").Replace(IO.Path.DirectorySeparatorChar, "\").Replace("'", "''") & "'")

                Dim boolExists As Boolean = False
                If DataRows IsNot Nothing AndAlso DataRows.Length > 0 Then boolExists = True

                If boolExists = False Then
                    'Delete Any Attachments that do not map to a record in TBL_ATTACHMENT
                    Try
                        ' Deletion is a direct file delete, with no recycle bin and no backup.
                        System.IO.File.Delete(strAttachmentFile)
                        AddLog(strAttachmentFile & " Deleted Successfully")
                        intDeleted += 1

                        'See if there are any other files left in the directory or if it is empty
                        If System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(strAttachmentFile), "*.*", IO.SearchOption.AllDirectories).Length = 0 Then
                            'Delete empty directory
                            Try
                                System.IO.Directory.Delete(System.IO.Path.GetDirectoryName(strAttachmentFile), True)
                                AddLog("Empty Directory " & System.IO.Path.GetDirectoryName(strAttachmentFile) & " Deleted Successfully")
                            Catch ex As Exception
                                ' A failed folder delete is logged but not counted in intFailed,
                                ' which counts only files.
                                AddError("Error deleting directory " & System.IO.Path.GetDirectoryName(strAttachmentFile) & ".  Error returned was " & ex.Message & ex.StackTrace)
                            End Try
                        End If
                    Catch ex As Exception
                        intFailed += 1
                        AddError("Error deleting " & strAttachmentFile & ".  Error returned was " & ex.Message & ex.StackTrace)
                    End Try
                End If
            Catch ex As Exception
                ' Catches failures outside the delete itself, such as a filter that
                ' DataTable.Select rejects, so one bad file name does not stop the loop.
                AddError("Error deleting " & AttachmentFiles(i) & ".  Error returned was " & ex.Message & ControlChars.NewLine & ex.StackTrace)
            End Try
        Next

        AddLog("Successfully Deleted " & intDeleted & " Files")
        AddLog("Failed to Delete " & intFailed & " Files")

        UpdateStatus("Writing Logs...", 0, 1)

        ' Both logs are named after the selected database and placed on the desktop. A database
        ' named Sales gives Sales_DeletedFiles.txt and Sales_FileDeletionErrors.txt.
        Dim strChangeLogPath As String = SafePath(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & MyConn.Database & "_DeletedFiles" & ".txt")
        Dim strErrorLogPath As String = SafePath(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & MyConn.Database & "_FileDeletionErrors" & ".txt")

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strChangeLogPath))
        ' WriteAllText replaces any file with the same name from an earlier run.
        IO.File.WriteAllText(strChangeLogPath, sbChangeLog.ToString)
        strOrphanedAttachmentsLogPath = strChangeLogPath
        ' The error log is written, and its path recorded, only when at least one error was added.
        ' That recorded path is what the prompts below test.
        If sbErrorLog.Length > 0 Then
            strOrphanedAttachmentsErrorLogPath = strErrorLogPath
            IO.File.WriteAllText(strErrorLogPath, sbErrorLog.ToString)
        End If

        UpdateStatus("Writing Logs...", 1, 1)
        System.Threading.Thread.Sleep(500)

        ' When both options are checked, DocumentsNoAttachmentWorker runs next and does the
        ' control reset and log prompt. This block runs only when this pass is the last one.
        If boolDeleteDocumentsNoAttachment = False Then
            EnableDisableControl(cmdOK, True)
            EnableDisableControl(txtServer, True)
            EnableDisableControl(cmdConnect, True)
            EnableDisableControl(cboDatabase, True)
            EnableDisableControl(chkDeleteDocumentsNoAttachment, True)
            EnableDisableControl(chkDeleteOrphanedAttachments, True)

            UpdateStatus("Processing Complete", 0, 1)

            If IO.File.Exists(strChangeLogPath) And strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Then
                If MsgBox("The log files have been written to the desktop.  Some errors were encountered during processing.  Would you like to view the logs now?", MsgBoxStyle.YesNo, "View Log Files?") = MsgBoxResult.Yes Then
                    OpenLog(strChangeLogPath)
                    OpenLog(strErrorLogPath)
                End If
            ElseIf IO.File.Exists(strChangeLogPath) And strOrphanedAttachmentsErrorLogPath.Trim.Length = 0 Then
                If MsgBox("The log file has been written to the desktop.  Would you like to view the log now?", MsgBoxStyle.YesNo, "View Log File?") = MsgBoxResult.Yes Then
                    OpenLog(strChangeLogPath)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes the TBL_HISTORY row of each attachment in the selected history type whose file name
    ''' matches no file under the Attachments folder. It then writes its own logs, restores the
    ''' controls, and offers to open the logs of every pass run this time.
    ''' </summary>
    Private Sub DocumentsNoAttachmentWorker()
        ' The button reads Cancel while the pass runs and is set to Close when it finishes.
        SetControlText(cmdCancel, "&Cancel")
        ' The orphan pass's entries are already in their own file, so restarting the builders
        ' keeps them out of this pass's logs.
        sbChangeLog = New System.Text.StringBuilder
        sbErrorLog = New System.Text.StringBuilder

        AddLog("Deleting Orphaned Attachments in " & MyConn.Database & " on " & MyConn.DataSource)

        ' The folder and file list are read again, so files the orphan pass deleted moments ago
        ' are no longer counted as present.
        Dim strAttachmentsPath As String = SafePath(GStr(New SqlClient.SqlCommand("SELECT CONFIGVALUE FROM CTL_DBCONFIG WHERE SECTION = 'DATASTORE' AND NAME = 'ROOT'", MyConn).ExecuteScalar) & "\Attachments")

        UpdateStatus("Loading Attachment Files...", 0, 1)
        Dim AttachmentFiles As String() = Nothing
        AttachmentFiles = IO.Directory.GetFiles(SafePath(strAttachmentsPath & "\"), "*.*", IO.SearchOption.AllDirectories)
        UpdateStatus("Loading Attachment Files...", 1, 1)
        System.Threading.Thread.Sleep(500)

        If ExitThread = True Then Exit Sub

        UpdateStatus("Loading File Information...", 0, AttachmentFiles.Length)
        ' Building an in-memory table of file names lets each attachment row below be checked with
        ' one Select instead of a disk lookup.
        Dim FileTable As New DataTable("Files")
        FileTable.Columns.Add("Path", GetType(String))
        FileTable.Columns.Add("FileName", GetType(String))
        FileTable.Columns.Add("FileSize", GetType(Long))

        For i As Integer = 0 To (AttachmentFiles.Length - 1)
            UpdateStatus("Loading File Information...", i + 1, AttachmentFiles.Length)

            Dim Path As String = AttachmentFiles(i)
            ' Names are upper-cased so the file-name filter below matches regardless of case.
            Dim strFileName As String = System.IO.Path.GetFileName(AttachmentFiles(i)).ToUpper
            ' FileInfo.Length throws if a file has vanished since the listing, and nothing here
            ' catches it, so that ends the run through Worker.
            Dim lngFileSize As Long = New System.IO.FileInfo(AttachmentFiles(i)).Length

            Dim dr As DataRow = FileTable.NewRow
            dr.Item("Path") = Path
            dr.Item("FileName") = strFileName
            dr.Item("FileSize") = lngFileSize
            FileTable.Rows.Add(dr)
        Next
        UpdateStatus("Loading File Information...", AttachmentFiles.Length, AttachmentFiles.Length)
        System.Threading.Thread.Sleep(500)

        If ExitThread = True Then Exit Sub

        UpdateStatus("Loading Attachments Table...", 0, 1)
        ' Only attachments whose history row has HISTORYTYPEID '-1' are loaded, so this pass never
        ' touches any other history entries.
        Dim AttachmentTable As DataTable = SQL.SqlGetDataTable(MyConn, "SELECT * FROM TBL_ATTACHMENT WHERE HISTORYID IN (SELECT HISTORYID FROM TBL_HISTORY WHERE HISTORYTYPEID = '-1')")

        UpdateStatus("Loading Attachments Table...", 1, 1)
        System.Threading.Thread.Sleep(500)

        If ExitThread = True Then Exit Sub

        UpdateStatus("Processing Files...", 0, AttachmentFiles.Length)

        Dim intDeleted As Integer = 0
        Dim intFailed As Integer = 0

        For i As Integer = 0 To (AttachmentTable.Rows.Count - 1)
            ' Cancelling between rows leaves without logs, as in the orphan pass.
            If ExitThread = True Then Exit Sub

            ' This matches by file name alone, upper-cased on both sides. A FILENAME
            ' stored as a path relative to the root ("Sub\Contract.pdf") is cut to its file name
            ' first. A file with the same name in any subfolder counts as present, and case
            ' differences never cause a miss.
            Dim filesDR() As DataRow = FileTable.Select("FileName = '" & IO.Path.GetFileName(AttachmentTable.Rows(i)("FILENAME").Replace("\", IO.Path.DirectorySeparatorChar)).Replace("'", "''").ToUpper & "'")

            Dim boolDocumentExists As Boolean = False
            If filesDR IsNot Nothing AndAlso filesDR.Length > 0 Then boolDocumentExists = True

            If boolDocumentExists = False Then
                'Delete Any History Entries (Which Kick Off the Database Trigger Which Deletes Orphaned Files from the Attachments Table)
                Try
                    ' The parameterised command keeps the HISTORYID value out of the SQL text.
                    Dim cmdDelete As New SqlClient.SqlCommand("DELETE FROM TBL_HISTORY WHERE HISTORYID = @HISTORYID", MyConn)
                    cmdDelete.Parameters.AddWithValue("@HISTORYID", AttachmentTable.Rows(i)("HISTORYID").ToString)
                    ' The affected row count is not checked, so intDeleted counts commands that
                    ' ran. Two attachment rows sharing one HISTORYID both count, even though the
                    ' second delete finds no row.
                    cmdDelete.ExecuteNonQuery()
                    AddLog(AttachmentTable.Rows(i)("FILENAME") & " Document Deleted Successfully")
                    intDeleted += 1
                Catch ex As Exception
                    intFailed += 1
                    AddError("Error deleting Document " & AttachmentTable.Rows(i)("FILENAME") & ".  Error returned was " & ex.Message)
                End Try
            End If
        Next

        AddLog("Successfully Deleted " & intDeleted & " Documents")
        AddLog("Failed to Delete " & intFailed & " Documents")

        UpdateStatus("Writing Logs...", 0, 1)
        ' These names differ from the orphan pass's, so both passes' logs can sit on the desktop
        ' together. A database named Sales gives Sales_DeletedDocuments.txt and
        ' Sales_DocumentDeletionErrors.txt.
        Dim strChangeLogPath As String = SafePath(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & MyConn.Database & "_DeletedDocuments" & ".txt")
        Dim strErrorLogPath As String = SafePath(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & MyConn.Database & "_DocumentDeletionErrors" & ".txt")

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strChangeLogPath))
        IO.File.WriteAllText(strChangeLogPath, sbChangeLog.ToString)
        strDocumentsNoAttachmentLogPath = strChangeLogPath
        ' As in the orphan pass, the error file and its path exist only when errors were recorded.
        If sbErrorLog.Length > 0 Then
            IO.File.WriteAllText(strErrorLogPath, sbErrorLog.ToString)
            strDocumentsNoAttachmentErrorLogPath = strErrorLogPath
        End If
        UpdateStatus("Writing Logs...", 1, 1)
        System.Threading.Thread.Sleep(500)

        ' This pass always runs last when it runs, so it alone restores the inputs for the next
        ' run.
        EnableDisableControl(cmdOK, True)
        EnableDisableControl(txtServer, True)
        EnableDisableControl(cmdConnect, True)
        EnableDisableControl(cboDatabase, True)
        EnableDisableControl(chkDeleteDocumentsNoAttachment, True)
        EnableDisableControl(chkDeleteOrphanedAttachments, True)

        ' strOrphanedAttachmentsLogPath is cleared in cmdOK_Click, so it is non-empty only if the orphan
        ' pass ran this time. The first branch covers both passes with errors, the second covers
        ' both passes without errors, and the Else covers this pass alone.
        If strOrphanedAttachmentsLogPath.Trim.Length > 0 And strDocumentsNoAttachmentLogPath.Trim.Length > 0 And (strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Or strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0) Then
            If MsgBox("The log files have been written to the desktop.  Some errors were encountered during processing.  Would you like to view the logs now?", MsgBoxStyle.YesNo, "View Log Files?") = MsgBoxResult.Yes Then
                If strOrphanedAttachmentsLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsLogPath)
                If strDocumentsNoAttachmentLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentLogPath)

                If strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsErrorLogPath)
                If strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentErrorLogPath)
            End If
        ElseIf strOrphanedAttachmentsLogPath.Trim.Length > 0 And strDocumentsNoAttachmentLogPath.Trim.Length > 0 And (strOrphanedAttachmentsErrorLogPath.Trim.Length = 0 And strDocumentsNoAttachmentErrorLogPath.Trim.Length = 0) Then
            If MsgBox("The log files have been written to the desktop.  Would you like to view the logs now?", MsgBoxStyle.YesNo, "View Log Files?") = MsgBoxResult.Yes Then
                If strOrphanedAttachmentsLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsLogPath)
                If strDocumentsNoAttachmentLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentLogPath)

                If strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsErrorLogPath)
                If strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentErrorLogPath)
            End If
        Else
            ' Only this pass ran, so only its own paths can be set; the guards below skip the
            ' empty orphan paths.
            If strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0 Then
                If MsgBox("The log files have been written to the desktop.  Some errors were encountered during processing.  Would you like to view the logs now?", MsgBoxStyle.YesNo, "View Log Files?") = MsgBoxResult.Yes Then
                    If strOrphanedAttachmentsLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsLogPath)
                    If strDocumentsNoAttachmentLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentLogPath)

                    If strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsErrorLogPath)
                    If strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentErrorLogPath)
                End If
            Else
                If MsgBox("The log file has been written to the desktop.  Would you like to view the logs now?", MsgBoxStyle.YesNo, "View Log File?") = MsgBoxResult.Yes Then
                    If strOrphanedAttachmentsLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsLogPath)
                    If strDocumentsNoAttachmentLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentLogPath)

                    If strOrphanedAttachmentsErrorLogPath.Trim.Length > 0 Then OpenLog(strOrphanedAttachmentsErrorLogPath)
                    If strDocumentsNoAttachmentErrorLogPath.Trim.Length > 0 Then OpenLog(strDocumentsNoAttachmentErrorLogPath)
                End If
            End If
        End If

        UpdateStatus("Processing Complete", 0, 1)
        ' The button now reads Close; clicking it still runs cmdCancel_Click, which sets
        ' ExitThread and closes the window.
        SetControlText(cmdCancel, "&Close")
    End Sub

    Private Delegate Sub delUpdateStatus(ByVal Status As String, ByVal Value As Integer, ByVal Max As Integer)
    ''' <summary>
    ''' Invoke runs doUpdateStatus on the UI thread and blocks the worker until it returns. Once the
    ''' form's handle is gone it throws, which is how Worker's filtered Catch ends a run after the
    ''' window closes.
    ''' </summary>
    Private Sub UpdateStatus(ByVal Status As String, ByVal Value As Integer, ByVal Max As Integer)
        Dim delEvent As New delUpdateStatus(AddressOf doUpdateStatus)
        Invoke(delEvent, Status, Value, Max)
    End Sub
    ''' <summary>
    ''' Value is assigned before Maximum, so Value must not exceed the Maximum left by the previous
    ''' call. Every stage starts at 0 and counts up to the Maximum it set, which keeps to that rule.
    ''' </summary>
    Private Sub doUpdateStatus(ByVal Status As String, ByVal Value As Integer, ByVal Max As Integer)
        lblStatus.Text = Status
        ProgressBar1.Value = Value
        ProgressBar1.Maximum = Max

        ' The label shows the raw numbers, for example "3 of 10" while the third of ten files is
        ' processed.
        lblCount.Text = Value & " of " & Max
    End Sub

    Private Sub AddLog(ByVal Entry As String)
        ' The lock object is separate from the builder, so replacing sbChangeLog in cmdOK_Click or
        ' DocumentsNoAttachmentWorker does not change which lock guards it.
        SyncLock objChangeLogLock
            ' Each line is a time with milliseconds and no date part, a tab, then the entry.
            sbChangeLog.AppendLine(Now.ToString("HH:mm:ss.fff") & ControlChars.Tab & Entry)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same line format as AddLog, under its own lock so change entries and error entries never
    ''' wait on each other.
    ''' </summary>
    Private Sub AddError(ByVal Entry As String)
        SyncLock objErrorLogLock
            sbErrorLog.AppendLine(Now.ToString("HH:mm:ss.fff") & ControlChars.Tab & Entry)
        End SyncLock
    End Sub

    Private Delegate Sub delEnableDisableControl(ByVal Control As Control, ByVal Enabled As Boolean)
    ''' <summary>
    ''' Lets the worker thread enable or disable a control by marshalling the change onto the UI
    ''' thread. Like UpdateStatus, it blocks and throws once the form is gone.
    ''' </summary>
    Private Sub EnableDisableControl(ByVal Control As Control, ByVal Enabled As Boolean)
        Dim delEvent As New delEnableDisableControl(AddressOf doEnableDisableControl)
        Invoke(delEvent, Control, Enabled)
    End Sub
    Private Sub doEnableDisableControl(ByVal Control As Control, ByVal Enabled As Boolean)
        Control.Enabled = Enabled
    End Sub

    Private Delegate Sub delSetControlText(ByVal Control As Control, ByVal Text As String)
    ''' <summary>
    ''' Marshals a text change onto the UI thread; used for the Cancel/Close caption of cmdCancel.
    ''' </summary>
    Private Sub SetControlText(ByVal Control As Control, ByVal Text As String)
        Dim delEvent As New delSetControlText(AddressOf doSetControlText)
        Invoke(delEvent, Control, Text)
    End Sub
    Private Sub doSetControlText(ByVal Control As Control, ByVal Text As String)
        Control.Text = Text
    End Sub

    Private Sub OpenLog(ByVal strPath As String)
        ' Mono cannot open a document through the shell, so on Unix the desktop's viewer opens it.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' The path is wrapped in quotes so a desktop path containing spaces reaches xdg-open
            ' as one argument.
            System.Diagnostics.Process.Start("xdg-open", """" & strPath & """")
        Else
            ' On Windows, starting a file path opens it in the program associated with .txt files.
            System.Diagnostics.Process.Start(strPath)
        End If
    End Sub

    ''' <summary>
    ''' Sets ExitThread before closing, so a running pass stops at its next check or at its next
    ''' Invoke on the closed form. Whatever was already deleted stays deleted, and that run writes
    ''' no logs.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ExitThread = True

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
