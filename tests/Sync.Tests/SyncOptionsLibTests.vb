Imports SyncDBLib

''' <summary>The option classes of the options dialog (SyncOptionsLib) without the dialog, on the SQL Server
''' stand-in: they read the control values and the user's options, and put their changes into the loaded
''' control table, which the dialog writes in one transaction.</summary>
Public Class SyncOptionsLibTests
    Implements IDisposable

    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
    Private ReadOnly Server As SqlServerStandIn.StandInServer = StartStandInDatabase(Ado)
    Private ReadOnly Access As New SyncDBAccess(Common, Ado)
    Private ReadOnly Sync As New SyncCommonLib.SyncCommon(Common, False, Access)

    Public Sub New()
        ' What the dialog's constructor hands the option classes.
        Dim Globals As Type = GetType(SyncOptionsLib.LoggingOptions).Assembly.GetType("SyncOptionsLib.Globals")
        Globals.GetField("cSyncCommon").SetValue(Nothing, Sync)
        Globals.GetField("cSyncDBAccess").SetValue(Nothing, Access)
        Globals.GetField("cAdoNet").SetValue(Nothing, Ado)
        Access.ControlValueSet("JobLogLevel", 20)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Ado.Dispose()
        Server.Stop()
    End Sub

    <Fact>
    Public Sub LoggingOptionsReadTheStoredValuesAndTheirChangesAreWrittenInOneTransaction()
        Sync.OptTraceUserInterface = False
        Sync.SyncOptionsSet()
        Dim Options As New SyncOptionsLib.LoggingOptions
        Assert.Equal(20, Options.JobLogLevel)
        Options.JobLogLevel = 6
        Options.TraceUserInterface = True
        Assert.True(Options.HasChanges)
        Assert.True(Options.SaveChanges())
        Assert.False(Options.HasChanges)
        ' Changed away and back, the option equals what was saved.
        Options.TraceUserInterface = False
        Options.TraceUserInterface = True
        Assert.False(Options.HasChanges)

        ' As the dialog writes its tables.
        Ado.BeginTransaction()
        Access.DataAdapterUpdate(Access.Tables.MELRADEX_Control)
        Ado.CommitTransaction()
        Assert.Equal(6, Access.ControlValueGet("JobLogLevel", 0))
        Dim NextRun As New SyncCommonLib.SyncCommon(Common, False, Access)
        NextRun.SyncOptionsGet()
        Assert.True(NextRun.OptTraceUserInterface)
    End Sub

    <Fact>
    Public Sub SchedulerOptionsTrackTheDefaultStartTimeAgainstTheSavedValue()
        Sync.optDefaultTime = 3600
        Sync.SyncOptionsSet()
        Dim Options As New SyncOptionsLib.SchedulerOptions
        Options.DefaultStartTime = Date.Today.AddHours(2)
        Assert.True(Options.SaveChanges())
        ' Set elsewhere and then back to the time it had when the page was built: that differs
        ' from what was saved, so it is still a change to save.
        Options.DefaultStartTime = Date.Today.AddHours(3)
        Options.DefaultStartTime = Date.Today.AddHours(1)
        Assert.True(Options.HasChanges)
    End Sub

    <Fact>
    Public Sub AValueStoredSinceItWasLoadedIsNotOverwrittenAndComesBack()
        Dim Options As New SyncOptionsLib.LoggingOptions
        Access.ControlValueSet("JobLogLevel", 30)
        Sync.SyncOptionsGet()
        Options.JobLogLevel = 6
        Assert.False(Options.SaveChanges())
        Assert.Equal(MELRADEX_Msg(1695), Options.ChangedValues)
        Assert.Equal(30, Options.JobLogLevel)
        Assert.False(Access.Tables.MELRADEX_Control.FindByItemName("JobLogLevel").RowState = DataRowState.Modified)
    End Sub
End Class
