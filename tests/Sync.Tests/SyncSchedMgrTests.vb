Imports SyncDBLib

''' <summary>The scheduler manager's logic under its window (the module SchedMgrGlobals, which the window
''' sets up), on the SQL Server stand-in.</summary>
Public Class SyncSchedMgrTests
    ''' <summary>
    ''' The module is looked up by name in the assembly that holds ServerListItem and is used only
    ''' through reflection; if that name changes, GetType returns Nothing and every call below
    ''' throws.
    ''' </summary>
    Private Shared ReadOnly Globals As Type = GetType(SyncSchedMgr.ServerListItem).Assembly.GetType("SyncSchedMgr.SchedMgrGlobals")

    <Fact>
    Public Sub AddedSchedulersAreStoredWithTheServersGiven()
        Dim Common = NewCommon()
        Dim Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
        Dim Db = StartStandInDatabase(Ado)
        Try
            Dim Tables As New DBTables, daSQL As SqlDataAdapter = Nothing, daOle As OleDb.OleDbDataAdapter = Nothing
            QuaroToTests.StoredServer(Tables, 1, "FS1")
            QuaroToTests.StoredServer(Tables, 2, "FS2")
            Ado.DataAdapterInit(Tables.Servers, True, daSQL, daOle)
            Ado.DataAdapterUpdate(Tables.Servers, daSQL, daOle)
            Dim ServerSet As New QuaroTo.MELRADEXServerSet(Common, New MELRADEXComServiceSetLib.ComServiceSet(Common), Ado)
            ServerSet.InitializeFromDatabase()
            ' These two non-public shared fields are set here in place of the values the window
            ' would set up before SchedulersAdd is called.
            Globals.GetField("ServerSet", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, ServerSet)
            Globals.GetField("g_WPFThemes", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, New MELRADEXWPFLib.WPFTheme(Common, Nothing, ""))

            ' Invoke takes an array of arguments, and its single argument is itself an object
            ' array holding only server 2, so FS1 is not passed.
            Globals.GetMethod("SchedulersAdd").Invoke(Nothing, {New Object() {ServerSet.Item(2)}})

            ' A second set loaded fresh from the database shows what SchedulersAdd stored, not
            ' what it changed in memory.
            Dim Reloaded As New QuaroTo.MELRADEXServerSet(Common, New MELRADEXComServiceSetLib.ComServiceSet(Common), Ado)
            Reloaded.InitializeFromDatabase()
            Assert.False(Reloaded.Item(1).HasScheduler)
            Assert.True(Reloaded.Item(2).HasScheduler)
        Finally
            Ado.CloseDB(True)
            Db.Stop()
        End Try
    End Sub
End Class
