''' <summary>The agent configuration program's logic under its windows: AgentServiceItem over ValriRiaLib.</summary>
<Collection("AgentConfig")>
Public Class ValriRiaTests
    Private Shared ReadOnly AgentServiceItem As Type = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppContext.BaseDirectory, "ValriRia.exe")).GetType("ValriRia.AgentServiceItem")

    <Fact>
    Public Sub AnAddedServerIsSavedAndListedFromItsSourceDatabase()
        Dim Common = NewCommon()
        NewConfig(Common)
        ' As the add-server form saves a new server: its service configuration, the list's item, the file.
        Dim Added As ServiceConfig = ServiceConfig.FindOrCreateServiceConfig("AGENT9")
        Activator.CreateInstance(AgentServiceItem, Added)
        Dim DB = Added.DBConfig
        Dim Source = DB.SourceDatabases.NewSourceDatabasesRow
        Source.DBGUID = Guid.NewGuid
        Source.Description = "SyncDB"
        DB.SourceDatabases.AddSourceDatabasesRow(Source)
        DB.ServiceConfigs(0).DBGUID = Source.DBGUID
        ServiceConfig.WriteXMLDatabase()
        DB.Clear()

        ServiceConfig.InitServiceConfig1(Common)
        Assert.True(ServiceConfig.ComputerAlreadyDefined("agent9"))
        Assert.False(ServiceConfig.ComputerAlreadyDefined("AGENT8"))
        Assert.Equal("AGENT9 (from SyncDB)", Activator.CreateInstance(AgentServiceItem, Assert.Single(ServiceConfig.ServiceConfigList)).ToString)
    End Sub
End Class
