''' <summary>The SQL Server stand-in: listens on 127.0.0.1 and runs one TdsSession a client, each on
''' its own SQLite connection to one database file.</summary>
Public Class StandInServer
    Public ReadOnly DbPath As String
    Private Listener As TcpListener

    Public Sub New(DbPath As String)
        Me.DbPath = DbPath
        SqliteFunction.RegisterFunction(GetType(RightFunction))
        SqliteFunction.RegisterFunction(GetType(DatabasePropertyFunction))
        Using Db As SqliteConnection = Open(), Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS StandInProcedures (Name TEXT PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT); " &
                "CREATE TABLE IF NOT EXISTS StandInSynonyms (Name TEXT PRIMARY KEY COLLATE NOCASE, Target TEXT)"
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Open() As SqliteConnection
        Dim Db As New SqliteConnection("Data Source=" & DbPath & ";Enlist=N")
        ' Mono's WCF can leave a transaction scope on a thread; the stand-in's work is never part of one.
        Using NoAmbient As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Db.Open()
        End Using
        Using Cmd As SqliteCommand = Db.CreateCommand
            Cmd.CommandText = "PRAGMA busy_timeout=30000"
            Cmd.ExecuteNonQuery()
        End Using
        Return Db
    End Function

    ''' <summary>Starts listening on the port (0 picks a free one) and returns the port.</summary>
    Public Function Start(Port As Integer) As Integer
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim T As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        T.Start()
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim Session As New TdsSession(Me, Listener.AcceptTcpClient())
                Dim T As New Thread(AddressOf Session.Run) With {.IsBackground = True}
                T.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Runs a script whose batches are split by GO lines; returns the errors.</summary>
    Public Function LoadScript(Script As String) As List(Of String)
        Dim Errors As New List(Of String)
        Using Session As New TdsSession(Me, Nothing)
            For Each Batch As String In Regex.Split(Script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If Batch.Trim <> "" AndAlso Not Session.Execute(Batch, Nothing, False) Then Errors.Add(Session.LastError)
            Next
        End Using
        Return Errors
    End Function
End Class

''' <summary>T-SQL's RIGHT(text, n), which SQLite lacks.</summary>
<SqliteFunction(Name:="TSQL_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class RightFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(Args As Object()) As Object
        If IsDBNull(Args(0)) OrElse IsDBNull(Args(1)) Then Return DBNull.Value
        Dim S As String = CStr(Args(0)), N As Integer = Math.Max(0, CInt(Args(1)))
        Return If(N >= S.Length, S, S.Substring(S.Length - N))
    End Function
End Class

''' <summary>T-SQL's DATABASEPROPERTYEX; the collation is the case-insensitive Latin1 one that the
''' login announces and COLLATE NOCASE gives.</summary>
<SqliteFunction(Name:="DATABASEPROPERTYEX", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class DatabasePropertyFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(Args As Object()) As Object
        Return If(String.Equals(Args(1).ToString, "Collation", StringComparison.OrdinalIgnoreCase), "SQL_Latin1_General_CP1_CI_AS", CObj(DBNull.Value))
    End Function
End Class
