' Opens SQL Server connections and returns them already open. GetConn supplies sa credentials from
' settings to SQLConnect, which picks SQL-login or Windows authentication from ConnectionType,
' concatenates a connection string and opens it. The caller owns the returned connection and must
' close it.
Option Compare Text

Imports System.Data.SqlClient

Partial Module GetSAPass

  ' Signs in to Server as sa, on master, with the sa password from the application's settings.
  Friend Function GetConn(ByVal Server As String, ByVal Timeout As Int32) As SqlConnection
    ' For example, GetConn("db1", 30) builds "SERVER=db1;UID=sa;PWD=…;DATABASE=master;Connect
    ' Timeout=30;MultipleActiveResultSets=True;Max Pool Size=100;" with nothing after it.
    Return SQLConnect(Server, "SQL", "master", "sa", My.Settings.SAPassword, Timeout)
  End Function

  ' MULTIPLE COMMANDS/CONNECTIONS
  Private Function SQLConnect(ByVal Server As String, ByVal ConnectionType As String, Optional ByVal Database As String = "master",
                              Optional ByVal Username As String = "", Optional ByVal Password As String = "",
                              Optional ByVal Timeout As Int32 = 90, Optional ByVal MaxPoolSize As Int32 = 100, Optional ByVal AppName As String = "") As SqlConnection

    ' A non-blank name becomes a full key-value segment, since it is appended last without its own
    ' key.
    If AppName.Trim.Length > 0 Then AppName = "Application Name=" & AppName & ";"

    Dim SQLConn As SqlConnection = Nothing

    ' WORKSTATION CONNECTION TYPES
    Select Case UCase(ConnectionType)

      ' SSPI, INTEGRATED and WINDOWS build identical strings, and Username and Password are
      ' ignored for them.
      Case "SSPI"
        SQLConn = New SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)

      Case "INTEGRATED"
        SQLConn = New SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)

      Case "WINDOWS"
        SQLConn = New SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)

      ' SQL always sends UID and PWD, even when they are empty.
      Case "SQL"
        SQLConn = New SqlConnection("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)

      ' Any other type falls back on Username: a non-empty one means SQL login, and an empty one
      ' means Windows authentication.
      Case Else
        If Username <> "" Then
          SQLConn = New SqlConnection("SERVER=" & Server & ";UID=" & Username & ";PWD=" & Password & ";DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)
        Else
          SQLConn = New SqlConnection("SERVER=" & Server & ";Integrated Security=SSPI;DATABASE=" & Database & ";Connect Timeout=" & Timeout & ";MultipleActiveResultSets=True;Max Pool Size=" & MaxPoolSize & ";" & AppName)
        End If

    End Select

    ' Open throws on failure or timeout, so no connection is returned then.
    SQLConn.Open()

    'Return Database Connection
    Return SQLConn

  End Function


End Module
