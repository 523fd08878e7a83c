' A stand-in for Microsoft SQL Server, which can't be had on these machines: a small server that
' speaks TDS 7.4 on 127.0.0.1 to System.Data.SqlClient and hands the SQL, translated from T-SQL,
' to SQLite (Mono.Data.Sqlite with libsqlite3). Any login is accepted; it is no SQL Server.
' Start: mono SqlServerStandIn.exe [--port 1433] [--db file.sqlite] [--schema Schema.sql]
Module Program
    Sub Main(args As String())
        Dim Port As Integer = 1433, DbPath As String = "SqlServerStandIn.sqlite", Schema As String = ""
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i).ToLowerInvariant
                Case "--port" : Port = CInt(args(i + 1))
                Case "--db" : DbPath = args(i + 1)
                Case "--schema" : Schema = args(i + 1)
            End Select
        Next
        ' The schema is loaded into a new database only, so a restart keeps the data.
        Dim IsNew As Boolean = Not File.Exists(DbPath)
        Dim Server As New StandInServer(DbPath)
        If IsNew AndAlso Schema <> "" Then
            For Each Err As String In Server.LoadScript(File.ReadAllText(Schema))
                Console.Error.WriteLine(Err)
            Next
        End If
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:{0}, database {1}", Server.Start(Port), DbPath)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
