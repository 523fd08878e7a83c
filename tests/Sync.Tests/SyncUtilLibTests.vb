Imports SyncUtilLib

''' <summary>ValidateDB, as the services call it before anything else.</summary>
Public Class SyncUtilLibTests
    <Fact>
    Public Sub ValidateDB_DatabaseNotReachable_ReturnsFailureWithTheReason()
        Dim Util As New MELRADEXSyncUtil(NewCommon())
        Dim ErrorMsg As String = "", FailServer As String = "", Server As String = "", DBName As String = "", Reg1 As String = "", Reg2 As String = ""
        ' The file lies in a fresh empty folder, so it never exists.
        Dim JetPath As String = NewFolder() & "missing.mdb"
        ' ErrorMsg is read afterwards, so ValidateDB fills it through its argument.
        Dim Status As Integer = Util.ValidateDB(ErrorMsg, JetPath, Server, FailServer, DBName, Reg1, Reg2, "", 0, MELRADEXSyncUtil.PromptOptions.None)
        Util.Dispose()
        Assert.Equal(1010, Status)
        Assert.Contains("missing.mdb", ErrorMsg)
    End Sub

    ''' <summary>A file holds the name of the shared data folder, so the folder can't be made: the
    ''' failure comes back as its code and message, though no connection was made yet.</summary>
    <Fact>
    Public Sub ValidateDB_SharedDataFolderCannotBeMade_ReturnsFailure()
        ' A product of its own, so that its data folder is this test's alone.
        Dim Common As New MELRADEXCommon("SyncTest" & Guid.NewGuid.ToString("N"), MELRADEXCommon.ProductIds.Undefined, "1.0.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.SyncCmd)
        ' This replaces the program-wide common object, as NewCommon does, so later tests that
        ' call NewCommon set their own.
        MELRADEXMsgManager4.cMELRADEX = Common
        ' Without the trailing backslash, the file gets the folder's exact name and blocks the
        ' directory from being made.
        Dim Blocker As String = Common.SharedDataFolderForProductVersion.TrimEnd("\"c)
        IO.File.WriteAllText(Blocker, "")
        Try
            Dim Util As New MELRADEXSyncUtil(Common)
            Dim ErrorMsg As String = ""
            Dim Status As Integer = Util.ValidateDB(ErrorMsg, "", "127.0.0.1,1", "", "SyncDB", "", "", "", 0, MELRADEXSyncUtil.PromptOptions.None)
            Util.Dispose()
            Assert.Equal(1010, Status)
            Assert.StartsWith("Message 2827Message 1871", ErrorMsg)
        Finally
            ' Deleting the file frees the name even when an assertion fails.
            IO.File.Delete(Blocker)
        End Try
    End Sub

    ''' <summary>A 7.3 database keeps its control values in the old table Control (ItemCode, the
    ''' version as a decimal); ValidateDB moves them into MELRADEX_Control as version 74.</summary>
    <Fact>
    Public Sub ValidateDB_Version73Database_ConvertsOldControlTable()
        Dim Common = NewCommon()
        Dim Server As New SqlServerStandIn.StandInServer(NewFolder() & "old.sqlite")
        Dim ServerName As String = "127.0.0.1," & Server.Start(0)
        Try
            ' This table serves only as the source of the rows for the inserts below.
            Dim Old As New DataTable("Control")
            Old.Columns.Add("ItemCode", GetType(String))
            Old.Columns.Add("CurrencyValue", GetType(Decimal))
            Old.Columns.Add("StringValue", GetType(String))
            ' 7.3D goes into the money column as the old version number.
            Old.Rows.Add("DBVersion", 7.3D, DBNull.Value)
            Old.Rows.Add("LockFolder", DBNull.Value, "\\files\locks\")
            Dim Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
            Ado.SaveConnectionInfo(ServerName:=ServerName, DBName:="SyncOld")
            Ado.Register1 = "sync" : Ado.Register2 = "sync"
            ' Only RelationRoots and the old Control table are created, without Schema.sql.
            Ado.ExecuteCmd("CREATE TABLE RelationRoots (RelationId int NOT NULL)", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            Ado.ExecuteCmd("CREATE TABLE Control (ItemCode nvarchar(254) NOT NULL PRIMARY KEY, CurrencyValue money NULL, StringValue nvarchar(255) NULL)", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            For Each Row As DataRow In Old.Rows
                ' ItemArray lists values in column order, matching the parameter names, and the
                ' DBNull values store NULL.
                Ado.ExecuteCmd("INSERT INTO Control (ItemCode, CurrencyValue, StringValue) VALUES (@Code, @Value, @Text)", CommandType.Text, 600, Row.ItemArray, {"@Code", "@Value", "@Text"}, Nothing, False)
            Next
            ' The connection is closed before ValidateDB runs; Ado is used again below with the
            ' same saved connection info.
            Ado.CloseDB(True)

            Dim Util As New MELRADEXSyncUtil(Common)
            Dim Status As Integer = Util.ValidateDB("", "", ServerName, "", "SyncOld", "sync", "sync", "", 0, MELRADEXSyncUtil.PromptOptions.None)
            Util.Dispose()

            Assert.Equal(0, Status)
            Dim Control As New DataTable
            Ado.FillDataTable("SELECT ItemName, IntegerValue, StringValue FROM MELRADEX_Control ORDER BY ItemName", Nothing, CommandType.Text, 600, Nothing, Nothing, False, Control)
            Ado.Dispose()
            ' Ordered by ItemName, DBVersion comes first; 7.3 becomes the integer 74, and the
            ' LockFolder string is carried over unchanged.
            Assert.Equal(Of Object)({"DBVersion", 74, "LockFolder", "\\files\locks\"},
                {Control.Rows(0)("ItemName"), Control.Rows(0)("IntegerValue"), Control.Rows(1)("ItemName"), Control.Rows(1)("StringValue")})
        Finally
            Server.Stop()
        End Try
    End Sub
End Class
