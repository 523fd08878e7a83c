Imports MELRADEXDBLib4
Imports SyncDBLib

Public Class SyncDBLibTests
    ''' <summary>A value of the column's type, different for each n, that fits the column's length.</summary>
    Private Shared Function Sample(Col As DataColumn, n As Integer) As Object
        Select Case Type.GetTypeCode(Col.DataType)
            Case TypeCode.String : Return Left(Chr(65 + n Mod 26) & n, If(Col.MaxLength > 0, Col.MaxLength, 100))
            Case TypeCode.Int32 : Return n
            Case TypeCode.Int16 : Return CShort(n)
            Case TypeCode.Byte : Return CByte(n)
            Case TypeCode.Single : Return CSng(n + 0.5)
            Case TypeCode.Double : Return n + 0.25
            Case TypeCode.Decimal : Return n + 0.5D
            Case TypeCode.Boolean : Return n Mod 2 = 1
            Case TypeCode.DateTime : Return #1/2/2020 3:04:05 AM#.AddMinutes(n)
        End Select
        Throw New NotSupportedException(Col.DataType.Name)
    End Function

    <Fact>
    Public Sub DBTablesFillFromWrittenDataAndTypedRowsReadAndWriteEveryColumn()
        NewCommon()
        Using Tables As New DBTables
            ' A plain DataSet of the same tables and columns, one row each, written as XML.
            Dim Plain As New DataSet(Tables.DataSetName) With {.Namespace = Tables.Namespace}
            For Each T As DataTable In Tables.Tables
                Dim P As DataTable = Plain.Tables.Add(T.TableName)
                For Each C As DataColumn In T.Columns
                    P.Columns.Add(C.ColumnName, C.DataType)
                Next
                P.Rows.Add(T.Columns.Cast(Of DataColumn).Select(Function(C) Sample(C, C.Ordinal + 1)).ToArray())
            Next
            Dim Xml As New IO.StringWriter
            Plain.WriteXml(Xml, XmlWriteMode.IgnoreSchema)
            Tables.ReadXml(New IO.StringReader(Xml.ToString), XmlReadMode.IgnoreSchema)

            Assert.Equal(32, Tables.Tables.Count)
            For Each T As DataTable In Tables.Tables
                Assert.Equal(1, T.Rows.Count)
                Dim Row As DataRow = T.Rows(0)
                For Each C As DataColumn In T.Columns
                    Dim Prop = Row.GetType.GetProperty(C.ColumnName)
                    Assert.True(Sample(C, C.Ordinal + 1).Equals(Prop.GetValue(Row)), T.TableName & "." & C.ColumnName)
                    Prop.SetValue(Row, Sample(C, C.Ordinal + 40))
                    Assert.True(Sample(C, C.Ordinal + 40).Equals(Row(C)), T.TableName & "." & C.ColumnName)
                Next
            Next
            Assert.Same(Tables.MELRADEX_Control(0), Tables.MELRADEX_Control.FindByItemName("O40"))
        End Using
    End Sub

    <Fact>
    Public Sub ControlNumIncrementServesItsBlockAndAsksTheDatabaseAfter()
        Dim Common = NewCommon()
        Using Ado As New MELRADEXAdoNet(Common), Access As New SyncDBAccess(Common, Ado)
            Dim NextNum As Integer = 148, EndOfRange As Integer = 150
            Assert.Equal(149, Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
            Assert.Equal(149, NextNum)
            Assert.Equal(150, Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))

            ' With check digits the next number is the next one whose last digit checks: 1 and 9.
            NextNum = 10 : EndOfRange = 1000
            Assert.Equal(19, Access.ControlNumIncrement("OrderNum", 50, True, NextNum, EndOfRange))

            ' The block is used up: the number comes from the database, here one that cannot be reached.
            Ado.SaveConnectionInfo("", "", "", "127.0.0.1,1", "SyncDB")
            Ado.DBConnString &= ";Connect Timeout=2"
            NextNum = 150 : EndOfRange = 150
            Assert.ThrowsAny(Of Exception)(Function() Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
            Assert.NotEqual(0, Common.MELRADEXErr_Number)
        End Using
    End Sub

    <Fact>
    Public Sub DataAdapterInitThatCannotReachTheDatabaseStopsDatabaseUse()
        Dim Common = NewCommon()
        Using Ado As New MELRADEXAdoNet(Common), Access As New SyncDBAccess(Common, Ado)
            Ado.SaveConnectionInfo("", "", "", "127.0.0.1,1", "SyncDB")
            Ado.DBConnString &= ";Connect Timeout=2"
            Assert.ThrowsAny(Of Exception)(Sub() Access.DataAdapterInit(Access.Tables.Schedules, False))
            Assert.False(Access.AllowDBUse)
        End Using
    End Sub
End Class

''' <summary>SyncDBAccess's control values and history deletes on the SQL Server stand-in, with the schema of Schema.sql.</summary>
Public Class SyncDBAccessOnStandInTests
    Implements IDisposable

    Private ReadOnly Server As SqlServerStandIn.StandInServer
    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    Private ReadOnly Ado As New MELRADEXAdoNet(Common)
    Private ReadOnly Access As SyncDBAccess

    Public Sub New()
        Server = StartStandInDatabase(Ado)
        Access = New SyncDBAccess(Common, Ado)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Access.Dispose()
        Ado.Dispose()
        Server.Stop()
    End Sub

    <Fact>
    Sub ControlNumIncrementHandsOutBlocksOfNumbers()
        Dim NextNum As Integer = 0, EndOfRange As Integer = 0
        Assert.Equal(1, Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
        Assert.Equal(50, EndOfRange)
        NextNum = 50
        Assert.Equal(51, Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
        Assert.Equal(100, EndOfRange)
        Assert.Equal(100, Access.ControlValueGet("OrderNum", 0))
        Assert.Equal(1D, Access.ControlNumIncrementDec("Batch"))
        Assert.Equal(2D, Access.ControlNumIncrementDec("Batch"))
    End Sub

    <Fact>
    Sub ControlValuesAreWrittenAndReadBackAndGuardedByTheirOriginal()
        Assert.True(Access.ControlValueSet("LockFolder", "C:\Locks"))
        Assert.Equal("C:\Locks", Access.ControlValueGet("LockFolder", ""))
        Dim Original As String = "C:\Other"
        Assert.False(Access.ControlValueSet("LockFolder", "D:\Locks", Original))
        Assert.Equal("C:\Locks", Original)
        Assert.True(Access.ControlValueSet("LockFolder", "D:\Locks", Original))
        Assert.Equal("D:\Locks", Access.ControlValueGet("LockFolder", ""))

        Dim Big As Long = 5000000000L
        Assert.True(Access.ControlValueSet("USN.1.C", Big))
        Assert.Equal(Big, Access.ControlValueGet("USN.1.C", 0L))
        Assert.Equal("missing", Access.ControlValueGet("NoSuchItem", "missing"))
    End Sub

    <Fact>
    Sub DeleteHistoryRemovesOneRelationsRows()
        For Relation As Integer = 1 To 2
            Ado.ExecuteCmd("INSERT INTO FileHistory (RelationId, FileId, RootNumber) VALUES (@R, 1, 0)", CommandType.Text, 600, {Relation}, {"@R"})
            Ado.ExecuteCmd("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (@R, 1, N'a.txt', 1)", CommandType.Text, 600, {Relation}, {"@R"})
            Ado.ExecuteCmd("INSERT INTO Nodes (RelationId, NodeId) VALUES (@R, 1)", CommandType.Text, 600, {Relation}, {"@R"})
        Next
        Assert.Equal(3, Access.DeleteHistory(1))
        Dim Left As Object = Nothing
        Ado.ExecuteCmd("SELECT count(*) FROM FileHistory WHERE RelationId = 2", CommandType.Text, 600, Nothing, Nothing, Left)
        Assert.Equal(1, CInt(Left))

        ' A relation with 5000 FileActions rows or more is deleted in batches; deleting one root keeps the other root's history.
        Ado.ExecuteCmd("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) VALUES (9, 1, N'0', 0), (9, 1, N'1', 1), (9, 1, N'2', 2), (9, 1, N'3', 3), (9, 1, N'4', 4), " &
                       "(9, 1, N'5', 5), (9, 1, N'6', 6), (9, 1, N'7', 7), (9, 1, N'8', 8), (9, 1, N'9', 9)", CommandType.Text, 600, Nothing, Nothing)
        Ado.ExecuteCmd("INSERT INTO FileActions (RelationId, NodeId, FileName, FileId) SELECT 3, 1, CAST(a.FileId * 1000 + b.FileId * 100 + c.FileId * 10 + d.FileId AS nvarchar(10)), " &
                       "a.FileId * 1000 + b.FileId * 100 + c.FileId * 10 + d.FileId FROM FileActions a, FileActions b, FileActions c, FileActions d " &
                       "WHERE a.RelationId = 9 AND b.RelationId = 9 AND c.RelationId = 9 AND d.RelationId = 9", CommandType.Text, 600, Nothing, Nothing)
        For Root As Integer = 0 To 1
            Ado.ExecuteCmd("INSERT INTO FileHistory (RelationId, FileId, RootNumber) VALUES (3, 1, @Root)", CommandType.Text, 600, {Root}, {"@Root"})
        Next
        Assert.Equal(1, Access.DeleteHistory(3, 1))
        Ado.ExecuteCmd("SELECT count(*) FROM FileHistory WHERE RelationId = 3 AND RootNumber = 0", CommandType.Text, 600, Nothing, Nothing, Left)
        Assert.Equal(1, CInt(Left))
    End Sub
End Class
