' Stand-in for SQL Server: one client's TDS session. Requests come as messages of one or more
' packets; each answer goes back as a tabular-result message of tokens.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Reads each TDS request message, builds the whole answer in Reply through Writer, and Run sends
''' it as one message after each request. Login has to come first: through UseDatabase it opens the
''' SQLite Connection that Batch and Rpc then use, and a use statement or a connection reset swaps
''' that connection. Batch and Rpc both end in Execute, which writes the result sets and DONE
''' tokens.
''' </summary>
Friend Class Session

    Private Const PacketSize As Integer = 4096
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly Reply As New IO.MemoryStream
    Private ReadOnly Writer As New IO.BinaryWriter(Reply, Encoding.Unicode)
    Private Connection As SqliteConnection
    Private DatabaseName As String = ""
    Private LoginDatabase As String = "master"

    Public Sub New(ByVal Client As TcpClient)
        Me.Client = Client
        Stream = Client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type, Status As Byte
                Dim Message() As Byte = ReadMessage(Type, Status)
                If Message Is Nothing Then Exit Do
                ' A connection taken again from the client's pool asks for a reset: back to the
                ' login's database.
                If (Status And &H18) <> 0 Then UseDatabase(LoginDatabase)
                Select Case Type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(Message) Then Exit Do
                    Case &H1 : Batch(Encoding.Unicode.GetString(Message, BitConverter.ToInt32(Message, 0), Message.Length - BitConverter.ToInt32(Message, 0)))
                    Case &H3 : Rpc(Message)
                    ' An attention only gets a DONE with its attention bit, because each request
                    ' has already run to its end; SQL Server stops the request that is running.
                    Case &H6 : WriteDone(&HFD, &H20, 0, 0)
                End Select
                Send()
            Loop
        Catch ex As IO.IOException
        Finally
            If Connection IsNot Nothing Then Connection.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef Type As Byte, ByRef Status As Byte) As Byte()
        Dim Body As New IO.MemoryStream
        Dim First As Boolean = True
        Do
            Dim Header() As Byte = ReadExactly(8)
            If Header Is Nothing Then Return Nothing
            If First Then Type = Header(0) : Status = Header(1) : First = False
            Dim Data() As Byte = ReadExactly(Header(2) * 256 + Header(3) - 8)
            If Data Is Nothing Then Return Nothing
            Body.Write(Data, 0, Data.Length)
            If (Header(1) And 1) = 1 Then Return Body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim Read As Integer = Stream.Read(Buffer, Done, Count - Done)
            If Read = 0 Then Return Nothing
            Done += Read
        End While
        Return Buffer
    End Function

    ' Sends what Writer holds as one message, split into packets.
    Private Sub Send()
        Dim Data() As Byte = Reply.ToArray()
        Reply.SetLength(0)
        Dim Offset As Integer = 0, PacketId As Integer = 1
        Do
            Dim Length As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Length = Data.Length
            Dim Header() As Byte = {4, If(Last, 1, 0), CByte((Length + 8) >> 8), CByte((Length + 8) And 255), 0, 51, CByte(PacketId And 255), 0}
            Stream.Write(Header, 0, 8)
            Stream.Write(Data, Offset, Length)
            Offset += Length : PacketId += 1
            If Last Then Exit Do
        Loop
    End Sub

    ' VERSION 11.0, ENCRYPTION not supported, INSTOPT matched, MARS off.
    Private Sub PreLogin()
        Dim Options() As Byte = {0, 1, 2, 4}
        ' Encryption is answered as not supported, so the session stays unencrypted; SQL Server
        ' itself can encrypt the connection.
        Dim Values()() As Byte = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim Offset As Integer = Options.Length * 5 + 1
        For i As Integer = 0 To Options.Length - 1
            Writer.Write(Options(i))
            Writer.Write(New Byte() {0, CByte(Offset), 0, CByte(Values(i).Length)})
            Offset += Values(i).Length
        Next
        Writer.Write(CByte(&HFF))
        For Each Value As Byte() In Values
            Writer.Write(Value)
        Next
    End Sub

    ' LOGIN7: only sa with the stand-in's password signs in.
    Private Function Login(ByVal Message() As Byte) As Boolean
        Dim Field = Function(At As Integer) Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, At), BitConverter.ToUInt16(Message, At + 2) * 2)
        Dim User As String = Field(40)
        ' The password comes with each byte's halves swapped, then XORed with A5.
        Dim Password() As Byte = Encoding.Unicode.GetBytes(Field(44))
        For i As Integer = 0 To Password.Length - 1
            Dim b As Integer = Password(i) Xor &HA5
            Password(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        If Not String.Equals(User, "sa", StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(Password) <> Program.SaPassword Then
            WriteError(18456, 14, "Login failed for user '" & User & "'.")
            WriteDone(&HFD, 2, 0, 0)
            Send()
            Return False
        End If
        If Field(68) <> "" Then LoginDatabase = Field(68)
        If Not UseDatabase(LoginDatabase) Then
            WriteDone(&HFD, 2, 0, 0)
            Send()
            Return False
        End If

        WriteEnvChange(7, Collation, New Byte() {})
        ' The packet size is always 4096, whatever the client asked for in LOGIN7, while SQL
        ' Server takes the size the client asks for.
        WriteEnvChange(4, Encoding.Unicode.GetBytes(PacketSize.ToString), Encoding.Unicode.GetBytes(PacketSize.ToString))
        Dim Name() As Byte = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        Writer.Write(CByte(&HAD))
        Writer.Write(CUShort(1 + 4 + 1 + Name.Length + 4))
        Writer.Write(New Byte() {1, &H74, 0, 0, 4, CByte(Name.Length / 2)})
        Writer.Write(Name)
        Writer.Write(New Byte() {11, 0, 0, 0})
        WriteDone(&HFD, 0, 0, 0)
        Return True
    End Function

    ' Opens the database's SQLite file (master is kept in memory) and tells the client.
    Private Function UseDatabase(ByVal Name As String) As Boolean
        Dim Path As String = IO.Path.Combine(Program.DataFolder, Name & ".db")
        If Not Name.Equals("master", StringComparison.OrdinalIgnoreCase) AndAlso Not IO.File.Exists(Path) Then
            WriteError(911, 16, "Database '" & Name & "' does not exist. Make sure that the name is entered correctly.")
            Return False
        End If
        If Connection IsNot Nothing Then Connection.Dispose()
        Connection = New SqliteConnection("Data Source=" & If(Name.Equals("master", StringComparison.OrdinalIgnoreCase), ":memory:", Path))
        Connection.Open()
        WriteEnvChange(1, Encoding.Unicode.GetBytes(Name), Encoding.Unicode.GetBytes(DatabaseName))
        DatabaseName = Name
        Return True
    End Function

    Private Sub Batch(ByVal Text As String)
        Dim Use As Match = Regex.Match(Text, "^\s*use\s+\[?([^\]]+?)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
        If Use.Success Then
            WriteDone(&HFD, If(UseDatabase(Use.Groups(1).Value), 0, 2), 0, 0)
        Else
            Execute(Text, New Dictionary(Of String, Object), &HFD)
        End If
    End Sub

    ' An RPC call of sp_executesql: the statement, the parameters' declaration, then the values.
    Private Sub Rpc(ByVal Message() As Byte)
        Dim At As Integer = BitConverter.ToInt32(Message, 0)
        Dim NameLength As Integer = BitConverter.ToUInt16(Message, At)
        Dim Procedure As String = If(NameLength = &HFFFF, If(BitConverter.ToUInt16(Message, At + 2) = 10, "sp_executesql", ""), Encoding.Unicode.GetString(Message, At + 2, NameLength * 2))
        At += If(NameLength = &HFFFF, 4, 2 + NameLength * 2) + 2
        Dim Values As New List(Of KeyValuePair(Of String, Object))
        While At < Message.Length
            Dim Name As String = Encoding.Unicode.GetString(Message, At + 1, Message(At) * 2)
            At += 1 + Message(At) * 2 + 1
            Values.Add(New KeyValuePair(Of String, Object)(Name, ReadValue(Message, At)))
        End While

        If Not Procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse Values.Count = 0 Then
            WriteError(2812, 16, "Could not find stored procedure '" & Procedure & "'.")
            WriteDone(&HFE, 2, 0, 0)
            Return
        End If
        Dim Parameters As New Dictionary(Of String, Object)
        For i As Integer = 2 To Values.Count - 1
            Parameters(Values(i).Key) = Values(i).Value
        Next
        Execute(CStr(Values(0).Value), Parameters, &HFF)
        Writer.Write(CByte(&H79))
        Writer.Write(0)
        WriteDone(&HFE, 0, 0, 0)
    End Sub

    ' A parameter's value: NVARCHAR, or NVARCHAR(MAX) sent in chunks.
    Private Function ReadValue(ByVal Message() As Byte, ByRef At As Integer) As Object
        Dim Type As Byte = Message(At)
        ' Only nvarchar parameters are read; SQL Server takes parameters of every type.
        If Type <> &HE7 Then Throw New NotSupportedException("Parameter type " & Type & " is not supported.")
        Dim MaxLength As Integer = BitConverter.ToUInt16(Message, At + 1)
        At += 3 + Collation.Length
        If MaxLength <> &HFFFF Then
            Dim Length As Integer = BitConverter.ToUInt16(Message, At)
            At += 2
            If Length = &HFFFF Then Return DBNull.Value
            At += Length
            Return Encoding.Unicode.GetString(Message, At - Length, Length)
        End If
        Dim Total As ULong = BitConverter.ToUInt64(Message, At)
        At += 8
        If Total = ULong.MaxValue Then Return DBNull.Value
        Dim Text As New IO.MemoryStream
        Do
            Dim Chunk As Integer = BitConverter.ToInt32(Message, At)
            Text.Write(Message, At + 4, Chunk)
            At += 4 + Chunk
            If Chunk = 0 Then Return Encoding.Unicode.GetString(Text.ToArray())
        Loop
    End Function

    ' Runs the statements on SQLite; master..sysdatabases is the databases that the folder holds,
    ' and EXEC sp_pkeys 'table' gives the columns of the table's primary key in key order.
    Private Sub Execute(ByVal Text As String, ByVal Parameters As Dictionary(Of String, Object), ByVal DoneToken As Byte)
        Try
            ' Apart from these two rewrites, the text goes to SQLite as it stands, so only
            ' SQLite's dialect runs, not Transact-SQL.
            Text = Regex.Replace(Text, "^\s*EXEC\s+sp_pkeys\s+'((?:[^']|'')*)'\s*$", "SELECT '$1' AS TABLE_NAME, name AS COLUMN_NAME, pk AS KEY_SEQ FROM pragma_table_info('$1') WHERE pk > 0 ORDER BY pk", RegexOptions.IgnoreCase)
            Dim SysDatabases As New Regex("(\[?master\]?\s*\.\s*(\[?dbo\]?)?\s*\.\s*)?\[?\bsysdatabases\b\]?", RegexOptions.IgnoreCase)
            If SysDatabases.IsMatch(Text) Then
                Text = SysDatabases.Replace(Text, "temp.sysdatabases")
                ' master is the only system database listed, and the files get dbid 5 onward in
                ' the order GetFiles returns them; SQL Server also lists tempdb, model and msdb.
                Using Fill As New SqliteCommand("CREATE TEMP TABLE IF NOT EXISTS sysdatabases (name TEXT, dbid INTEGER); DELETE FROM temp.sysdatabases; INSERT INTO temp.sysdatabases VALUES ('master', 1)", Connection)
                    Fill.ExecuteNonQuery()
                    Fill.CommandText = "INSERT INTO temp.sysdatabases VALUES (@name, @dbid)"
                    Dim Files() As String = IO.Directory.GetFiles(Program.DataFolder, "*.db")
                    For i As Integer = 0 To Files.Length - 1
                        Fill.Parameters.Clear()
                        Fill.Parameters.AddWithValue("@name", IO.Path.GetFileNameWithoutExtension(Files(i)))
                        Fill.Parameters.AddWithValue("@dbid", i + 5)
                        Fill.ExecuteNonQuery()
                    Next
                End Using
            End If

            Using Command As New SqliteCommand(Text, Connection)
                For Each Parameter In Parameters
                    Command.Parameters.AddWithValue(Parameter.Key, Parameter.Value)
                Next
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do
                        If Reader.FieldCount > 0 Then WriteResultSet(Reader, DoneToken)
                    Loop While Reader.NextResult()
                    WriteDone(DoneToken, If(Reader.RecordsAffected >= 0, &H10, 0) Or If(DoneToken = &HFF, 1, 0), 0, Math.Max(Reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is NotSupportedException
            ' Every failure becomes error 50000, not the number SQL Server gives that error.
            WriteError(50000, 16, ex.Message)
            WriteDone(DoneToken, 2 Or If(DoneToken = &HFF, 1, 0), 0, 0)
        End Try
    End Sub

    ' COLMETADATA, then the rows, then DONE with their count. A column of whole numbers goes as
    ' bigint, of other numbers as float, of bytes as varbinary(max), of anything else as
    ' nvarchar(max).
    Private Sub WriteResultSet(ByVal Reader As SqliteDataReader, ByVal DoneToken As Byte)
        Dim Rows As New List(Of Object())
        While Reader.Read()
            Dim Row(Reader.FieldCount - 1) As Object
            Reader.GetValues(Row)
            Rows.Add(Row)
        End While

        Writer.Write(CByte(&H81))
        Writer.Write(CUShort(Reader.FieldCount))
        ' Column types follow the values read, not the declared types as on SQL Server; a column
        ' with no value but NULL goes as nvarchar(max).
        Dim Kinds(Reader.FieldCount - 1) As Char
        For Column As Integer = 0 To Reader.FieldCount - 1
            Dim c As Integer = Column
            Dim Values = Rows.Select(Function(r) r(c)).Where(Function(v) Not IsDBNull(v)).ToList()
            Kinds(c) = If(Values.Count = 0, "T"c,
                       If(Values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean), "I"c,
                       If(Values.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Long OrElse TypeOf v Is Integer), "F"c,
                       If(Values.All(Function(v) TypeOf v Is Byte()), "B"c, "T"c))))
            Writer.Write(0)
            Writer.Write(CUShort(1))
            Select Case Kinds(c)
                Case "I"c : Writer.Write(New Byte() {&H26, 8})
                Case "F"c : Writer.Write(New Byte() {&H6D, 8})
                Case "B"c : Writer.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else : Writer.Write(New Byte() {&HE7, &HFF, &HFF}) : Writer.Write(Collation)
            End Select
            WriteBVarChar(Reader.GetName(c))
        Next

        For Each Row In Rows
            Writer.Write(CByte(&HD1))
            For c As Integer = 0 To Row.Length - 1
                Dim Value As Object = Row(c)
                Select Case Kinds(c)
                    Case "I"c, "F"c
                        Writer.Write(CByte(If(IsDBNull(Value), 0, 8)))
                        If Not IsDBNull(Value) AndAlso Kinds(c) = "I"c Then Writer.Write(Convert.ToInt64(Value))
                        If Not IsDBNull(Value) AndAlso Kinds(c) = "F"c Then Writer.Write(Convert.ToDouble(Value))
                    Case Else
                        If IsDBNull(Value) Then
                            Writer.Write(ULong.MaxValue)
                        Else
                            Dim Data() As Byte = If(Kinds(c) = "B"c, CType(Value, Byte()), Encoding.Unicode.GetBytes(If(TypeOf Value Is Date, CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))))
                            Writer.Write(CULng(Data.Length))
                            If Data.Length > 0 Then Writer.Write(Data.Length) : Writer.Write(Data)
                            Writer.Write(0)
                        End If
                End Select
            Next
        Next
        WriteDone(DoneToken, &H11, &HC1, Rows.Count)
    End Sub

    Private Sub WriteDone(ByVal Token As Byte, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long)
        Writer.Write(Token)
        Writer.Write(CUShort(Status))
        Writer.Write(CUShort(Command))
        Writer.Write(Count)
    End Sub

    Private Sub WriteError(ByVal Number As Integer, ByVal Severity As Byte, ByVal Text As String)
        Dim Server() As Byte = Encoding.Unicode.GetBytes(Program.InstanceName)
        Writer.Write(CByte(&HAA))
        Writer.Write(CUShort(4 + 1 + 1 + 2 + Text.Length * 2 + 1 + Server.Length + 1 + 4))
        Writer.Write(Number)
        Writer.Write(New Byte() {1, Severity})
        Writer.Write(CUShort(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
        WriteBVarChar(Program.InstanceName)
        WriteBVarChar("")
        Writer.Write(1)
    End Sub

    Private Sub WriteEnvChange(ByVal Type As Byte, ByVal NewValue() As Byte, ByVal OldValue() As Byte)
        ' Text values count characters, byte values count bytes.
        Dim Divisor As Integer = If(Type = 7, 1, 2)
        Writer.Write(CByte(&HE3))
        Writer.Write(CUShort(3 + NewValue.Length + OldValue.Length))
        Writer.Write(New Byte() {Type, CByte(NewValue.Length \ Divisor)})
        Writer.Write(NewValue)
        Writer.Write(CByte(OldValue.Length \ Divisor))
        Writer.Write(OldValue)
    End Sub

    Private Sub WriteBVarChar(ByVal Text As String)
        Writer.Write(CByte(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

End Class
