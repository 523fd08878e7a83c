''' <summary>The database schema of 025_SyncDBLib, created and used through SqlClient on the SQL
''' Server stand-in, which each test starts on a free loopback port with a database of its own.</summary>
Public Class SqlServerStandInTests
    Implements IDisposable

    Private ReadOnly Server As SqlServerStandIn.StandInServer
    Private ReadOnly Db As SqlConnection

    Public Sub New()
        Server = New SqlServerStandIn.StandInServer(NewFolder() & "sync.sqlite")
        Db = New SqlConnection($"Server=127.0.0.1,{Server.Start(0)};Database=SyncTest;User ID=sync;Password=sync;Pooling=false")
        Db.Open()
        Dim SchemaFile As String = IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "025_SyncDBLib", "src", "Schema.sql")
        For Each Batch As String In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(SchemaFile), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If Batch.Trim <> "" Then Run(Batch)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
        Server.Stop()
    End Sub

    Private Function Run(Sql As String, ParamArray Args As Object()) As Integer
        Using Cmd As New SqlCommand(Sql, Db)
            For i As Integer = 0 To Args.Length - 2 Step 2 : Cmd.Parameters.AddWithValue(CStr(Args(i)), Args(i + 1)) : Next
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Fill(Sql As String, Optional Type As CommandType = CommandType.Text) As DataTable
        Dim Table As New DataTable
        Using Cmd As New SqlCommand(Sql, Db) With {.CommandType = Type}, Adapter As New SqlDataAdapter(Cmd)
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    <Fact>
    Sub SchedulesRowKeepsEveryColumnTypeAndTakesAParameterisedUpdate()
        Dim Started As New Date(2024, 5, 6, 7, 8, 9, 120)
        Run("INSERT INTO Schedules (ScheduleId, ScheduleName, ScheduleType, Description, Status, NextExecution, RunTime, RetryCount, FilterFileSize, Flags) " &
            "VALUES (@Id, @Name, @Type, @Description, 'W', @Next, @RunTime, @Retry, @Size, @Flags)",
            "@Id", 7, "@Name", "Nightly", "@Type", CByte(2), "@Description", New String("d"c, 5000), "@Next", Started,
            "@RunTime", 1.5, "@Retry", CShort(3), "@Size", 1234.5678D, "@Flags", 9)
        Assert.Equal(1, Run("UPDATE Schedules SET Status = @Status, LastStarted = @Started WHERE ScheduleId = @Id", "@Status", "B", "@Started", Started, "@Id", 7))

        Dim Row As DataRow = Fill("SELECT * FROM Schedules WHERE ScheduleName = N'NIGHTLY'").Rows(0)
        Assert.Equal(Of Object)({7, "Nightly", CByte(2), "B", Started, Started, 1.5, CShort(3), 1234.5678D, 9},
            {Row("ScheduleId"), Row("ScheduleName"), Row("ScheduleType"), Row("Status"), Row("NextExecution"), Row("LastStarted"), Row("RunTime"), Row("RetryCount"), Row("FilterFileSize"), Row("Flags")})
        Assert.Equal(5000, CStr(Row("Description")).Length)
        Assert.Equal(DBNull.Value, Row("Terminate"))
    End Sub

    <Fact>
    Sub FailedStatementIsReportedAsSqlServerReportsIt()
        Run("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (1, 2, N'a.txt', 1)")
        Dim Ex As SqlException = Assert.Throws(Of SqlException)(Sub() Run("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (1, 2, N'A.TXT', 2)"))
        Assert.Equal(2627, Ex.Number)
        Assert.Contains("PRIMARY KEY constraint 'PK_FileActions_Rel_NodeId_FileName'", Ex.Message)
        Assert.Equal(208, Assert.Throws(Of SqlException)(Sub() Run("SELECT * FROM Relations")).Number)
    End Sub

    <Fact>
    Sub StoredProceduresOfTheSchemaDoTheirWork()
        For Each Values As String In {"1, 1, '2020-01-01', 20, 1", "1, 2, '2020-01-01', 1, 1", "2, 1, '2099-01-01', 20, 1", "3, 1, '2020-01-01', 1, 1"}
            Run("INSERT INTO JobLog (ExecId, EventNum, EventTime, EventSeverity, EventCategory) VALUES (" & Values & ")")
        Next
        Using Cmd As New SqlCommand("DelJobLogStartLines", Db) With {.CommandType = CommandType.StoredProcedure}
            Cmd.Parameters.AddWithValue("@paramDate", New Date(2024, 1, 1))
            Assert.Equal(1, Cmd.ExecuteNonQuery())
        End Using
        Using Cmd As New SqlCommand("DelJobLogByExecId", Db) With {.CommandType = CommandType.StoredProcedure}
            Cmd.Parameters.AddWithValue("@paramExecId", 3)
            Assert.Equal(1, Cmd.ExecuteNonQuery())
        End Using
        Assert.Equal({"1/2", "2/1"}, Fill("SELECT ExecId, EventNum FROM JobLog ORDER BY ExecId").Rows.Cast(Of DataRow).Select(Function(R) $"{R(0)}/{R(1)}"))

        Run("INSERT INTO Schedules (ScheduleId, NextExecution) VALUES (1, '2030-01-01'); INSERT INTO Schedules (ScheduleId, NextExecution) VALUES (2, '2025-01-01')")
        Assert.Equal({2, 1}, Fill("SchedulesNext", CommandType.StoredProcedure).Rows.Cast(Of DataRow).Select(Function(R) CInt(R("ScheduleId"))))
    End Sub
End Class
