Imports System.Reflection
Imports SyncDBLib

''' <summary>The endpoint program's logic under its window (the module SyncEndpointGlobals, which AppInit
''' sets up), on a database of the SQL Server stand-in. AppInit's own database start names WPF's
''' WindowStartupLocation, which Mono can't load, so the module gets the database objects here as
''' InitializeDatabaseObjects makes them.</summary>
<Collection("AgentConfig")>
Public Class SyncEndpointTests
    Implements IDisposable

    Private Shared ReadOnly Globals As Type = GetType(SyncEndpoint.MonitorJob).Assembly.GetType("SyncEndpoint.SyncEndpointGlobals")
    Private Const Shared_ As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
    Private ReadOnly Server As SqlServerStandIn.StandInServer = StartStandInDatabase(Ado)
    Private ReadOnly SchedulerPort As Integer = FreePort()

    ''' <summary>A database with schedules 1 and 2, and an agent configuration with the scheduler SCHED1 on
    ''' localhost and this computer's agent at a port where none answers.</summary>
    Public Sub New()
        Dim Config As ValriRia = NewConfig(Common)
        AddAgent(Config, "SCHED1", SchedulerPort).Table.DataSet.Tables("ServiceConfigs").Rows(0)("AgentOptions") = MFTEnums.Server_ServiceConfigsFlags.Scheduler
        AddAgent(Config, MachineName.LocalMachine.ComputerName, FreePort())
        ServiceConfig.WriteXMLDatabase()
        Ado.ExecuteCmd("INSERT INTO Schedules (ScheduleId, ScheduleName, Status) VALUES (1, 'Old', 'W')", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
        Ado.ExecuteCmd("INSERT INTO Schedules (ScheduleId, ScheduleName, Status) VALUES (2, 'Dropped', 'H')", CommandType.Text, 600, Nothing, Nothing, Nothing, False)
        Dim Sync As New SyncCommonLib.SyncCommon(Common, True, New SyncDBAccess(Common, Ado))
        For Each Table As DataTable In Sync.cSyncDBAccess.Tables.Tables
            Sync.cSyncDBAccess.DataAdapterInit(Table)
        Next
        For Each Field In New Dictionary(Of String, Object) From {{"cAdoNet", Ado}, {"cSyncDBAccess", Sync.cSyncDBAccess}, {"cSyncCommon", Sync},
                {"g_LocalDBGuid", New Guid(Sync.GetDatabaseGUID(False))}, {"g_WPFThemes", New MELRADEXWPFLib.WPFTheme(Common, Nothing, "")},
                {"_ServiceSet", SelriTo.AppInitUtil.GetConfiguredComServiceSet(Common)}}
            Globals.GetField(Field.Key, Shared_).SetValue(Nothing, Field.Value)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Server.Stop()
    End Sub

    <Fact>
    Public Sub SchedulersOfTheConfigurationAreListedAndSubscribedTo()
        Dim Host As ServiceHost = New StatusServiceStandIn().Open(SchedulerPort, MFTEnums.EncryptionTypes.None)
        Try
            Globals.GetMethod("LoadServersList", Shared_).Invoke(Nothing, Nothing)
            Dim Scheduler = Assert.Single(CType(Globals.GetProperty("g_Servers", Shared_).GetValue(Nothing), IEnumerable(Of SelriTo.SchedulerServiceItem)))
            Assert.Equal("SCHED1", Scheduler.DisplayName)
            Dim Until As Date = Date.UtcNow.AddSeconds(30)
            Do Until Scheduler.Licensed OrElse Date.UtcNow > Until
                Threading.Thread.Sleep(100)
            Loop
            Assert.True(Scheduler.Licensed, Scheduler.ToolTipMessage)
        Finally
            Host.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub MergedJobDefinitionsAddChangeAndRemoveTheLocalRows()
        Dim Master As New DBTables
        For Each Schedule In {(1, "Renamed"), (3, "Added")}
            ' The master sends every column; a held schedule ("H") is not started.
            Dim Row = Master.Schedules.NewSchedulesRow
            For Each Col As DataColumn In Master.Schedules.Columns
                Row(Col) = If(Col.DataType Is GetType(String), "H", If(Col.DataType Is GetType(Date), Date.UtcNow, Convert.ChangeType(0, Col.DataType)))
            Next
            Row.ScheduleId = Schedule.Item1
            Row.ScheduleName = Schedule.Item2
            Master.Schedules.AddSchedulesRow(Row)
        Next
        Dim Command As New ZendaTec.CommandRequest With {.DBGuid = CType(Globals.GetField("g_LocalDBGuid", Shared_).GetValue(Nothing), Guid)}
        Using Xml As New IO.StringWriter
            Master.WriteXml(Xml, XmlWriteMode.IgnoreSchema)
            Command.CommandText = Xml.ToString
        End Using
        Globals.GetMethod("UpdateJobDefinitionsAndLaunch", Shared_).Invoke(Nothing, {Command})
        Dim Stored As New DataTable
        Ado.FillDataTable("SELECT ScheduleId, ScheduleName FROM Schedules ORDER BY ScheduleId", Nothing, CommandType.Text, 600, Nothing, Nothing, False, Stored)
        Assert.Equal(Of Object)({1, "Renamed", 3, "Added"}, Stored.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub
End Class
