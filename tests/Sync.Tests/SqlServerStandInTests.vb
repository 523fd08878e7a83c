''' <summary>The database schema of SyncDBLib, created and used through MELRADEXAdoNet on the SQL
''' Server stand-in, which each test starts on a free loopback port with a database of its own.</summary>
Public Class SqlServerStandInTests
    Implements IDisposable

    Private ReadOnly Server As SqlServerStandIn.StandInServer
    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    ''' <summary>
    ''' Ado shares Common, so errors Ado records can be read through Common.MELRADEXErr_Description.
    ''' </summary>
    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)

    Public Sub New()
        Server = StartStandInDatabase(Ado)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ado is closed and disposed before the server stops, so its connection ends while the
        ' server can still answer.
        Ado.CloseDB(True)
        Ado.Dispose()
        Server.Stop()
    End Sub

    Private Function Run(Sql As String, Values As Object(), Names As String(), Optional Type As CommandType = CommandType.Text) As Integer
        ' Returns ExecuteCmd's count of affected rows, which the tests compare with 1. The command
        ' timeout is 600.
        Return Ado.ExecuteCmd(Sql, Type, 600, Values, Names, Nothing, False)
    End Function

    Private Function Fill(Sql As String, Optional Type As CommandType = CommandType.Text) As DataTable
        Dim Table As New DataTable
        Ado.FillDataTable(Sql, Nothing, Type, 600, Nothing, Nothing, False, Table)
        Return Table
    End Function

    <Fact>
    Sub SchedulesRowWithEveryColumnTypeIsWrittenUpdatedAndReadBack()
        Dim Schedules As New DataTable("Schedules"), daSQL As SqlDataAdapter = Nothing, daOle As OleDb.OleDbDataAdapter = Nothing
        Ado.DataAdapterInit(Schedules, True, daSQL, daOle, True)
        ' The 120 milliseconds must survive the round trip, since the comparison below is exact.
        Dim Started As New Date(2024, 5, 6, 7, 8, 9, 120)
        ' The keys are column names and the values are the expected read-back. They cover byte,
        ' short, integer, double, decimal, date and a 5000-character string.
        Dim Values As New Dictionary(Of String, Object) From {{"ScheduleId", 7}, {"ScheduleName", "Nightly"}, {"ScheduleType", CByte(2)},
            {"Description", New String("d"c, 5000)}, {"Status", "W"}, {"NextExecution", Started}, {"RunTime", 1.5}, {"RetryCount", CShort(3)},
            {"FilterFileSize", 1234.5678D}, {"Flags", 9}}
        Dim Row As DataRow = Schedules.NewRow
        For Each Value In Values : Row(Value.Key) = Value.Value : Next
        Schedules.Rows.Add(Row)
        Assert.Equal(1, Ado.DataAdapterUpdate(Schedules, daSQL, daOle))

        Assert.Equal(1, Run("UPDATE Schedules SET Status = @Status, LastStarted = @LastStarted WHERE ScheduleId = @ScheduleId", {"B", Started, 7}, {"@Status", "@LastStarted", "@ScheduleId"}))
        ' The expected values follow the UPDATE, and LastStarted is added, so the comparison
        ' covers both.
        Values("Status") = "B" : Values("LastStarted") = Started
        ' N'NIGHTLY' finds the row stored as "Nightly", so text comparison here ignores case.
        Dim ReadBack As DataRow = Fill("SELECT * FROM Schedules WHERE ScheduleName = N'NIGHTLY'").Rows(0)
        ' Each value is compared with Equals, in dictionary order, so the type must come back
        ' unchanged. For example, CShort(3) does not equal an Integer 3.
        Assert.Equal(Values.Values, Values.Keys.Select(Function(Name) ReadBack(Name)))
        ' Terminate was never given a value, so it reads back as DBNull.
        Assert.Equal(DBNull.Value, ReadBack("Terminate"))
    End Sub

    <Fact>
    Sub EveryTableOfDBTablesIsWrittenAndReadBackThroughSyncDBAccess()
        ' Gives each column a value chosen by its type: "7" for strings, a fixed date, True for
        ' Boolean, and 7 converted to any other type, e.g. 7D for a Decimal column.
        Dim Sample As Func(Of DataColumn, Object) = Function(C) If(C.DataType Is GetType(String), "7", If(C.DataType Is GetType(Date), CObj(#1/2/2020 3:04:05 AM#),
            If(C.DataType Is GetType(Boolean), True, Convert.ChangeType(7, C.DataType))))
        Using Access As New SyncDBLib.SyncDBAccess(Common, Ado)
            For Each T As DataTable In Access.Tables.Tables
                Access.DataAdapterInit(T, True)
                Access.DataAdapterFill(T)
                ' The Fill just before loads the existing rows, so the update inserts only this
                ' new row.
                T.Rows.Add(T.Columns.Cast(Of DataColumn).Select(Sample).ToArray)
                Assert.Equal(1, Access.DataAdapterUpdate(T))
                Access.DataAdapterFill(T)
                ' Some row must equal the sample in every column. The table name labels the table
                ' that fails.
                Assert.True(T.Rows.Cast(Of DataRow).Any(Function(R) T.Columns.Cast(Of DataColumn).All(Function(C) Sample(C).Equals(R(C)))), T.TableName)
            Next
        End Using
    End Sub

    <Fact>
    Sub FailedStatementIsReportedAsTheCodeReportsSqlErrors()
        Run("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (1, 2, N'a.txt', 1)", Nothing, Nothing)
        ' 'A.TXT' differs from 'a.txt' only in case, yet it clashes with the key on RelationId,
        ' NodeId and FileName.
        Dim Ex As SqlException = Assert.Throws(Of SqlException)(Sub() Run("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (1, 2, N'A.TXT', 2)", Nothing, Nothing))
        ' 2627 is SQL Server's error number for a violated PRIMARY KEY or UNIQUE constraint.
        Assert.Equal(2627, Ex.Number)
        Assert.Contains("PRIMARY KEY constraint 'PK_FileActions_Rel_NodeId_FileName'", Ex.Message)
        ' Besides the exception, the failure is recorded in Common, with the SQL text and the
        ' constraint name.
        Assert.Contains("SQL=INSERT INTO FileActions", Common.MELRADEXErr_Description)
        Assert.Contains("PK_FileActions_Rel_NodeId_FileName", Common.MELRADEXErr_Description)
    End Sub

    <Fact>
    Sub StoredProceduresOfTheSchemaDoTheirWork()
        For Each Values As String In {"1, 1, '2020-01-01', 20, 1", "1, 2, '2020-01-01', 1, 1", "2, 1, '2099-01-01', 20, 1", "3, 1, '2020-01-01', 1, 1"}
            ' Each tuple is ExecId, EventNum, EventTime, EventSeverity and EventCategory.
            Run("INSERT INTO JobLog (ExecId, EventNum, EventTime, EventSeverity, EventCategory) VALUES (" & Values & ")", Nothing, Nothing)
        Next
        ' Before the 2024 cutoff, 1/1 (severity 20) is removed while 1/2 and 3/1 (severity 1)
        ' stay. The 2099 row 2/1 stays too, so exactly one row is deleted.
        Assert.Equal(1, Run("DelJobLogStartLines", {New Date(2024, 1, 1)}, {"@paramDate"}, CommandType.StoredProcedure))
        Assert.Equal(1, Run("DelJobLogByExecId", {3}, {"@paramExecId"}, CommandType.StoredProcedure))
        ' After ExecId 3 is deleted, only 1/2 and 2/1 remain.
        Assert.Equal({"1/2", "2/1"}, Fill("SELECT ExecId, EventNum FROM JobLog ORDER BY ExecId").Rows.Cast(Of DataRow).Select(Function(R) $"{R(0)}/{R(1)}"))

        Run("INSERT INTO Schedules (ScheduleId, NextExecution) VALUES (1, '2030-01-01'); INSERT INTO Schedules (ScheduleId, NextExecution) VALUES (2, '2025-01-01')", Nothing, Nothing)
        ' SchedulesNext returns schedule 2 (2025) before schedule 1 (2030), the earliest
        ' NextExecution first.
        Assert.Equal({2, 1}, Fill("SchedulesNext", CommandType.StoredProcedure).Rows.Cast(Of DataRow).Select(Function(R) CInt(R("ScheduleId"))))
    End Sub
End Class
