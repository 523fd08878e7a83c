''' <summary>SyncFiles64 run as the program, under Mono, on a database of the SQL Server stand-in that
''' knows this computer; its console output and its trace (/T) are what it reports.</summary>
Public Class SyncFiles64Tests
    Implements IDisposable

    Private ReadOnly Ado As New MELRADEXDBLib4.MELRADEXAdoNet(NewCommon())
    Private ReadOnly Server As SqlServerStandIn.StandInServer = StartStandInDatabase(Ado)
    Private ReadOnly DBSwitches As String = $"/I{Ado.SQLServerName} /DSyncTest /$sync /#sync"
    Private ReadOnly TraceFolder As String = NewFolder()

    Public Sub New()
        StoreRow(Ado, "Servers", New Dictionary(Of String, Object) From {{"ServerId", 1}, {"ServerName", MachineName.LocalMachineName}})
        StoreRow(Ado, "MELRADEX_Control", New Dictionary(Of String, Object) From {{"ItemName", "LockFolder"}, {"StringValue", NewFolder()}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ado.CloseDB(True)
        Server.Stop()
    End Sub

    ''' <summary>Runs SyncFiles64.exe with Args and its trace on, this computer's file I/O service the stand-in (at the default
    ''' port and security of a computer without agent configuration); returns what it wrote to the console, then its trace.</summary>
    Private Function Run(Args As String) As String
        Dim Host As New ServiceHost(New FileIOServiceStandIn)
        Host.AddServiceEndpoint(GetType(ZendaTec.IFileIOService), ServiceConfig.CreateBinding(Nothing, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 65536, True, 0),
                                $"net.tcp://localhost:{ServicePort(ServiceConfig.DefaultTCPPort, 1)}/{ServiceConfig.ServiceName_FileIOService}{CInt(ConnectionConfig.DefaultEncryptionType)}")
        Host.Open()
        Dim Info As New Diagnostics.ProcessStartInfo(Diagnostics.Process.GetCurrentProcess.MainModule.FileName,
                                                     $"""{IO.Path.Combine(AppContext.BaseDirectory, "SyncFiles64.exe")}"" {Args} /Q /T /P{TraceFolder}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Program As Diagnostics.Process = Diagnostics.Process.Start(Info)
            Dim Output As String = Program.StandardOutput.ReadToEnd
            Program.WaitForExit()
            Host.Abort()
            Return Output & String.Concat(IO.Directory.GetFiles(TraceFolder).Select(AddressOf IO.File.ReadAllText))
        End Using
    End Function

    <Fact>
    Public Sub HelpListsTheSwitchesAndEndsTheRun()
        Dim Output = Run("/?")
        Assert.Contains("/TA" & vbTab & "Trace all communication services for Job Package.", Output)
        Assert.DoesNotContain("Command line:", Output)
    End Sub

    <Fact>
    Public Sub RelationMissingFromTheDatabaseIsReported()
        Dim Output = Run(DBSwitches & " /RNoSuchRelation")
        Assert.Contains("Message 4704Message 4705", Output)
        Assert.DoesNotContain("Job set to Busy status", Output)
    End Sub

    <Fact>
    Public Sub RunOfARelationStopsAtTheLicenceCheck()
        ' A job Docs that mirrors one folder into another, run by this computer's agent; it takes its rights from its folder.
        Dim Folders = {NewFolder(), NewFolder()}
        IO.File.WriteAllText(Folders(0) & "a.txt", "a")
        StoreRow(Ado, "DesktopFolders", New Dictionary(Of String, Object) From {{"DesktopFolderId", 1}, {"FolderName", "Jobs"}})
        StoreRow(Ado, "RelationRoots", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"DesktopFolderId", 1}, {"RelationName", "Docs"}, {"Flags", 2048}})
        StoreRow(Ado, "RelationRules", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"RuleNumber", 1S}, {"SubDir", "\"}, {"Method", SyncCommonLib.SyncCommon.RuleMethods.Mirror}, {"DoSubs", True}, {"FileMask", "*"}})
        For Each Root As Short In {1, 2}
            StoreRow(Ado, "RootPaths", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"RootNumber", Root}, {"RootPath", Folders(Root - 1)}, {"AgentId", 1}, {"ServerId", 1}, {"IsSource", Root = 1}})
            StoreRow(Ado, "RelationRulePaths", New Dictionary(Of String, Object) From {{"RelationId", 5}, {"RuleNumber", 1S}, {"RootNumber", Root}, {"Flags", SyncCommonLib.SyncCommon.RuleIncludeRootFlags.IncludeAsDestination}})
        Next
        Call New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, New SyncCommonLib.SyncCommon(cMELRADEX, True, New SyncDBLib.SyncDBAccess(cMELRADEX, Ado))).AddDefaultSecurity()

        Dim Output = Run(DBSwitches & " /RDocs")
        Assert.Contains("Job set to Busy status: Docs", Output)
        Assert.Contains("Message 4363Message 6159", Output)
        Assert.Empty(IO.Directory.GetFiles(Folders(1)))
    End Sub
End Class
