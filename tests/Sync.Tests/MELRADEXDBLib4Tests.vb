Imports MELRADEXDBLib4

''' <summary>
''' There is no Collection attribute here. Each test builds its own common object through OwnCommon,
''' so their data folders do not overlap.
''' </summary>
Public Class MELRADEXDBLib4Tests
    ''' <summary>A common object of a product of its own, so its data folder holds only this test's files.</summary>
    Private Shared Function OwnCommon() As MELRADEXCommon
        ' The Guid in the product name makes SharedDataFolderForProductVersion unique to this
        ' call.
        Dim Common As New MELRADEXCommon("SyncTest" & Guid.NewGuid.ToString("N"), MELRADEXCommon.ProductIds.Undefined, "1.0.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.SyncCmd)
        ' The message manager holds one shared common object, so each call replaces the one a
        ' previous test set.
        MELRADEXMsgManager4.cMELRADEX = Common
        Return Common
    End Function

    <Fact>
    Public Sub ConnectionSettingsAreWrittenAndReadBack()
        Dim Common = OwnCommon()
        Try
            Using Ado As New MELRADEXAdoNet(Common)
                ' The user name and password are stored already passed through TranslateTo with
                ' keys 1 and 2. The connection string read back later must hold them in plain
                ' form.
                Ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("syncuser", 1)
                Ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("secret", 2)
                ' An empty Jet file argument, with a server and a database given, makes this a SQL
                ' Server setting with partner1 as failover partner.
                Ado.SaveConnectionInfo("", "partner1", "", "server1", "SyncDB")
                Assert.True(Ado.IsSqlServer)
                ' Writes the settings to MELRADEXAdoNet.xml in the shared data folder, as the
                ' check after the Using block confirms.
                Ado.WriteConnectionInfo()
            End Using
            Assert.True(IO.File.Exists(Common.SharedDataFolderForProductVersion & "MELRADEXAdoNet.xml"))
            Using Ado As New MELRADEXAdoNet(Common)
                Ado.DBInfoFileName = ""  ' as ValidateDB sets it for the programs, which pass no name
                ' With every argument empty, SaveConnectionInfo leaves the settings read from the
                ' file in place, as the checks after it require.
                Ado.SaveConnectionInfo("", "", "")
                Assert.Equal("server1", Ado.SQLServerName)
                Assert.Equal("SyncDB", Ado.SQLDBName)
                Assert.Equal("partner1", Ado.SQLFailoverPartner)
                Assert.False(Ado.IsJet)
                ' Parsed so that each part of the built connection string can be checked on its
                ' own.
                Dim Conn As New Data.SqlClient.SqlConnectionStringBuilder(Ado.DBConnString)
                Assert.Equal("server1", Conn.DataSource)
                Assert.Equal("partner1", Conn.FailoverPartner)
                Assert.Equal("syncuser", Conn.UserID)
                Assert.Equal("secret", Conn.Password)
            End Using
        Finally
            ' The folder belongs to this test's product only, so deleting it recursively removes
            ' this test's files and nothing else.
            IO.Directory.Delete(Common.SharedDataFolderForProductVersion, True)
        End Try
    End Sub

    <Fact>
    Public Sub SqlServerThatCannotBeReachedIsReported()
        Dim Common = OwnCommon()
        Using Ado As New MELRADEXAdoNet(Common)
            ' Port 1 on the loopback address is not expected to answer, and the two-second timeout
            ' keeps the failure quick.
            Ado.SaveConnectionInfo("", "", "", "127.0.0.1,1", "SyncDB")
            Ado.DBConnString &= ";Connect Timeout=2"
            Dim WasOpen As Boolean = True
            ' With the last argument False, failure comes back as a nonzero number, is also stored
            ' in the common object's error fields, and WasOpen is set False. With True, the next
            ' call throws instead.
            Dim Result = Ado.OpenDatabase("", WasOpen, False)
            Assert.NotEqual(0, Result)
            Assert.False(WasOpen)
            Assert.Equal(Result, Common.MELRADEXErr_Number)
            Assert.NotEmpty(Common.MELRADEXErr_Description)
            Assert.ThrowsAny(Of Exception)(Function() Ado.OpenDatabase("", WasOpen, True))
        End Using
    End Sub

    <Fact>
    Public Sub JetFileThatCannotBeOpenedIsReported()
        Dim Common = OwnCommon()
        Using Ado As New MELRADEXAdoNet(Common)
            ' A path in a new, empty folder, so this is a Jet setting that cannot be opened.
            Ado.SaveConnectionInfo(IO.Path.Combine(NewFolder(), "missing.mdb"))
            Assert.True(Ado.IsJet)
            Assert.NotEqual(0, Ado.OpenDatabase())
            Assert.NotEmpty(Common.MELRADEXErr_Description)
        End Using
    End Sub

    <Fact>
    Public Sub ATransactionRolledBackLeavesNothingAndOneCommittedAfterAFailedStatementKeepsWhatWasWritten()
        Using Ado As New MELRADEXAdoNet(OwnCommon())
            Dim Server = StartStandInDatabase(Ado)
            Try
                Dim Insert As String = "INSERT INTO PriorityDefinitions (PriorityId, PriorityName) VALUES (@Id, @Name)"
                Ado.BeginTransaction()
                Ado.ExecuteCmd(Insert, CommandType.Text, 600, {1, "one"}, {"@Id", "@Name"})
                ' The first transaction is rolled back, so row 1 must not remain.
                Ado.RollbackTransaction()
                Ado.BeginTransaction()
                Ado.ExecuteCmd(Insert, CommandType.Text, 600, {2, "two"}, {"@Id", "@Name"})
                ' The repeated id 2 fails inside the open transaction. Committing afterwards still
                ' keeps row 2, so "two" is the only name read back.
                Assert.ThrowsAny(Of Exception)(Function() Ado.ExecuteCmd(Insert, CommandType.Text, 600, {2, "again"}, {"@Id", "@Name"}))
                Ado.CommitTransaction()
                Dim Names As DataTable = Nothing
                Ado.FillDataTable("SELECT PriorityName FROM PriorityDefinitions", Names)
                Assert.Equal({"two"}, Names.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Finally
                ' CloseDB runs before the server stops, even when a check failed.
                Ado.CloseDB(True)
                Server.Stop()
            End Try
        End Using
    End Sub
End Class
