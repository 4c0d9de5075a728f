' Stand-in for SQL Server. It answers the SQL Server Resolution Protocol for its instance name on
' UDP 127.0.0.1:1434 and speaks TDS on a 127.0.0.1 TCP port. It signs in sa with the password it
' was started with, and hands each statement to SQLite: one SQLite file (<name>.db) a database in
' the data folder, and master a database of its own kept in memory.
' Usage: SqlServer.exe <data folder> [TCP port, 0 for any free one] [sa password]
Imports System.Net
Imports System.Net.Sockets

Module Program

    Public Const InstanceName As String = "ACT7"
    Public DataFolder As String
    Public SaPassword As String = ""

    Sub Main(ByVal Args() As String)
        DataFolder = IO.Path.GetFullPath(Args(0))
        IO.Directory.CreateDirectory(DataFolder)
        If Args.Length > 2 Then SaPassword = Args(2)

        Dim Listener As New TcpListener(IPAddress.Loopback, If(Args.Length > 1, CInt(Args(1)), 0))
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Browser As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Call New Threading.Thread(Sub() AnswerBrowser(Browser, Port)) With {.IsBackground = True}.Start()
        Console.WriteLine("SQL Server stand-in: instance " & InstanceName & " on 127.0.0.1:" & Port & ", databases in " & DataFolder)

        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Call New Session(Client).Run()) With {.IsBackground = True}.Start()
        Loop
    End Sub

    ' Resolution Protocol: CLNT_UCAST_INST (4, instance name, 0) gets SVR_RESP (5, length, text
    ' naming the TCP port). An unknown instance name gets no answer.
    Private Sub AnswerBrowser(ByVal Browser As UdpClient, ByVal Port As Integer)
        Do
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            Dim Request() As Byte = Browser.Receive(From)
            If Request.Length < 2 OrElse Request(0) <> 4 Then Continue Do
            If Not String.Equals(Encoding.ASCII.GetString(Request, 1, Request.Length - 1).TrimEnd(Chr(0)), InstanceName, StringComparison.OrdinalIgnoreCase) Then Continue Do

            Dim Text() As Byte = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & InstanceName & ";IsClustered;No;Version;11.0.0.0;tcp;" & Port & ";;")
            Dim Answer(Text.Length + 2) As Byte
            Answer(0) = 5
            BitConverter.GetBytes(CUShort(Text.Length)).CopyTo(Answer, 1)
            Text.CopyTo(Answer, 3)
            Browser.Send(Answer, Answer.Length, From)
        Loop
    End Sub

End Module
