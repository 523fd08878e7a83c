Imports QuaroTo
Imports SyncDBLib
Imports MELRADEXLicenseLib4
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' Tests MELRADEXServerSet against its private shared tables. Most tests merge rows straight into
''' them by reflection, and one writes them to a database and reads them back.
''' </summary>
Public Class QuaroToTests
    Private ReadOnly m_ServerSet As MELRADEXServerSet

    Public Sub New()
        NewCommon()
        m_ServerSet = New MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX))
    End Sub

    ''' <summary>The set's own tables, which the program fills from the database.</summary>
    Private Shared Function SetTables() As DBTables
        ' g_ServersTables is a static field, so every set in the process reads the same tables.
        ' Merging into it affects sets made both before and after.
        Return CType(GetType(MELRADEXServerSet).GetField("g_ServersTables", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), DBTables)
    End Function

    Private Shared Sub Sign(Row As DBTables.ServersRow)
        With Row
            ' Security2 is the check value computed from these columns. A row whose columns change
            ' after Sign no longer matches it, as the void-row test shows.
            .Security2 = MELRADEXServerSet.Servers_Security2_Calc(.ServerId, .NetType, .NetSubType, .DateChecked, .Flags, .VersionMajor, .VersionMinor, .SV_Type, .SV_Flags, .LicensedUse, .ProductUse)
        End With
    End Sub

    ''' <summary>A Servers row as the program stores it for a Windows server, with its check value.</summary>
    Friend Shared Function StoredServer(Tables As DBTables, ServerId As Integer, Name As String, Optional Flags As Integer = 0) As DBTables.ServersRow
        Dim Row = Tables.Servers.NewServersRow
        For Each Col As DataColumn In Tables.Servers.Columns
            ' Every column first gets a non-null value: an empty string, a fixed date, or the
            ' type's default. The check value is then never computed over nulls.
            Row(Col) = If(Col.DataType Is GetType(String), "", If(Col.DataType Is GetType(Date), #1/1/2020#, Activator.CreateInstance(Col.DataType)))
        Next
        Row.ServerId = ServerId
        Row.ServerName = Name
        ' Security holds the name passed through TranslateTo with key 3. Changing ServerName alone
        ' afterwards, as the second test does, is enough to void the row.
        Row.Security = MELRADEXCrypto.Symmetric.TranslateTo(Name, 3)
        Row.SV_Type = SV_101_TYPES.SV_TYPE_NT Or SV_101_TYPES.SV_TYPE_SERVER
        Row.SV_Flags = ZendaTec.ServerInfo.MELRADEXServerInfoFlags.IsServer
        Row.VersionMajor = 6
        Row.VersionMinor = 1
        Row.Flags = Flags
        Sign(Row)
        Tables.Servers.AddServersRow(Row)
        Return Row
    End Function

    Private Shared Sub Load(Tables As DBTables)
        ' AcceptChanges comes first, so the merged rows arrive unchanged rather than as additions.
        Tables.AcceptChanges()
        SetTables().Merge(Tables)
    End Sub

    <Fact>
    Public Sub SetReadsItsServersFromTheDatabaseAndWritesTheirChangesBack()
        Dim Ado As New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX)
        Dim Db = StartStandInDatabase(Ado)
        Try
            Dim Tables As New DBTables, daSQL As SqlClient.SqlDataAdapter = Nothing, daOle As OleDb.OleDbDataAdapter = Nothing
            StoredServer(Tables, 1, "FS1")
            StoredServer(Tables, 2, "FS2")
            ' Builds adapters for the Servers table so the two stored rows are written to the
            ' database before the set reads it.
            Ado.DataAdapterInit(Tables.Servers, True, daSQL, daOle)
            Ado.DataAdapterUpdate(Tables.Servers, daSQL, daOle)

            Dim ServerSet As New MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), Ado)
            ServerSet.InitializeFromDatabase()
            ' Marking server 1's agent as running adds its agent configurations, which
            ' UpdateDatabase must write along with the server change.
            ServerSet.Item(1).AgentRunning = True
            Assert.True(ServerSet.UpdateDatabase())

            Dim Reloaded As New MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), Ado)
            Reloaded.InitializeFromDatabase()
            Dim Server = Reloaded.Item(1)
            Assert.False(Server.ServerVoid)
            Assert.True(Server.AgentRunning)
            Assert.Equal(2, Server.AgentConfigs.Count)
            ' FindServer matches fs2 to FS2 without regard to case. That server's agent was never
            ' marked running, so it has no configurations.
            Assert.Empty(Reloaded.FindServer("fs2").AgentConfigs)
        Finally
            Ado.CloseDB(True)
            Ado.Dispose()
            Db.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ChangedServerRowsAreVoidUnlessTheProgramWroteThem()
        Dim Tables As New DBTables
        ' Rows 1 and 2 are changed after Sign and row 3 is not, so only server 3 keeps a matching
        ' check value.
        StoredServer(Tables, 1, "FS1").LicensedUse = MELRADEXServerItem.ProductFlags.SureSync
        StoredServer(Tables, 2, "FS2").ServerName = "FS9"
        StoredServer(Tables, 3, "FS3")
        Load(Tables)

        Dim Tampered = m_ServerSet.Item(1)
        Assert.True(Tampered.ServerVoid)
        ' A void row reads as no license and server type 0, whatever its columns hold.
        Assert.Equal(MELRADEXServerItem.ProductFlags.none, Tampered.LicensedUse)
        Assert.Equal(0, CInt(Tampered.ServerType))
        Assert.True(m_ServerSet.Item(2).ServerVoid)
        Assert.False(m_ServerSet.Item(3).ServerVoid)

        ' SetOSVersion changes the version through the program, so the row stays valid. The
        ' accepted copy is merged back and is seen by a set made before the merge.
        m_ServerSet.Item(3).SetOSVersion(10, 0)
        Dim Written = SetTables().Copy
        Written.AcceptChanges()
        Dim Reloaded As New MELRADEXServerSet(cMELRADEX, New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX), New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX))
        SetTables().Merge(Written)
        Assert.False(Reloaded.Item(3).ServerVoid)
        Assert.Equal(10, Reloaded.Item(3).VersionMajor)
    End Sub

    <Fact>
    Public Sub RunningAgentGetsTwoListenConfigsThatRejectChangesDrops()
        Dim Tables As New DBTables
        StoredServer(Tables, 1, "FS1")
        Load(Tables)
        Dim Server = m_ServerSet.Item(1)

        Server.AgentRunning = True
        Assert.Equal(2, Server.AgentConfigs.Count)
        ' A listen port is added once. Asking again for the same port, binding and encryption
        ' returns the same row, and the shared tables go from two agent configs to three.
        Dim Port = Server.FindOrAddListenPort(9100, MELRADEXEnumLib.MFTEnums.BindingTypes.TCP, MELRADEXEnumLib.MFTEnums.EncryptionTypes.None, "")
        Assert.Same(Port, Server.FindOrAddListenPort(9100, MELRADEXEnumLib.MFTEnums.BindingTypes.TCP, MELRADEXEnumLib.MFTEnums.EncryptionTypes.None, ""))
        Assert.Equal(3, SetTables().AgentConfigs.Count)
        Dim Connection = Server.FindOrAddAgentConnection(2, "cfg", "")
        Assert.Same(Connection, Server.FindOrAddAgentConnection(2, "cfg", ""))

        ' RejectChanges drops every change since Load, including the configs added to the shared
        ' tables, so AgentRunning and both counts return to their loaded state.
        Server.RejectChanges()
        Assert.False(Server.AgentRunning)
        Assert.Empty(Server.AgentConfigs)
        Assert.Equal(0, SetTables().AgentConfigs.Count)
    End Sub

    <Fact>
    Public Sub UseServerGivesAnFtpServerItsFixedDetailsAndVoidsOneWithoutAServiceHost()
        Dim Tables As New DBTables
        ' LicensedUse is set after Sign, so both rows load void. UseServer then gives the FTP
        ' server fixed details and makes it valid, while FS2, with SV_Type 0, stays void.
        StoredServer(Tables, 1, "FTP1", MELRADEXServerItem.ServersFlags.FTP).LicensedUse = 1
        StoredServer(Tables, 2, "FS2").SV_Type = 0
        Load(Tables)
        Dim Service = New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX).LocalServiceItem

        Dim Ftp = m_ServerSet.Item(1)
        Assert.True(Ftp.ServerVoid)
        Assert.True(Ftp.UseServer(Service))
        Assert.False(Ftp.ServerVoid)
        Assert.Equal("FTP", Ftp.Provider)
        Assert.Equal(SV_101_TYPES.SV_TYPE_SERVER, Ftp.ServerType)

        Dim Other = m_ServerSet.Item(2)
        Other.UseServer(Service)
        Assert.True(Other.ServerVoid)
        Assert.Contains("5852", Other.ServerVoidReason.Message)
    End Sub
End Class
