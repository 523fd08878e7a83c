Imports GalveZo
Imports MELRADEXComServiceSetLib
Imports ZendaTec

''' <summary>
''' Tests of the file I/O service through a program's connection to it, against local folders, an
''' FTP server run as a child process, and a duplex WCF channel for browse replies. The class shares
''' the "AgentConfig" collection, so it never runs in parallel with other classes that rewrite the
''' agent configuration.
''' </summary>
<Collection("AgentConfig")>
Public Class GalveZoTests
    ''' <summary>Opens this computer's file I/O service and returns a program's connection to it.</summary>
    Private Shared Function StartFileIOService(Optional ByRef Port As Integer = 0) As ComServiceItem
        ' A fresh common object and configuration are made, and this computer is added with a free
        ' port. The configuration is written before the service is created. Port is handed back so
        ' a caller can build the service's address itself.
        Dim Common = NewCommon()
        Dim Config = NewConfig(Common)
        Port = FreePort()
        AddAgent(Config, MachineName.LocalMachine.ComputerName, Port)
        ServiceConfig.WriteXMLDatabase()
        Dim Service As New FileIOService(MELRADEXEnums.LogDetailLevels.None, Config, Common)
        ' The connection is found or created for this computer by name with the SQM_Server flag.
        Return New ComServiceSet(Common).FindOrCreateServiceItem(MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.SQM_Server)
    End Function

    ''' <summary>An FTP server on 127.0.0.1 (Debian's pyftpdlib) serving Folder to the user u, password p.</summary>
    Private Shared Function StartFtpServer(Folder As String, ByRef Ftp As MELRADEXFtpProperties) As Process
        Dim Port As Integer = FreePort()
        Dim Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -w -d {Folder} -u u -P p") With {.UseShellExecute = False, .RedirectStandardError = True})
        Ftp = New MELRADEXFtpProperties With {.HostName = "127.0.0.1", .PortNumber = Port, .UserName = "u", .UserPassword = "p", .UsePassive = True}
        ' This waits for the server by trying a TCP connect up to 50 times, 100 ms apart (about 5
        ' seconds). It returns the process even if no connect succeeded.
        For Try_ As Integer = 1 To 50
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Server
    End Function

    ''' <summary>Has the service run Action on the file Name under Root (through Ftp when it is given) and returns the request that comes back.</summary>
    Private Shared Function Run(Agent As ComServiceItem, Action As FileTaskRequest.ActionRequests, Root As String, Name As String, Ftp As MELRADEXFtpProperties,
                                Optional FindData As MELRADEXFindData = Nothing) As FileTaskRequest
        ' The request has a single ActionPath whose result starts as Busy; the outcome is read
        ' from that path in the returned request.
        Dim Request As New FileTaskRequest With {.FileAction = Action, .Subfolder = "", .PrimaryFileName = Name, .FindData = FindData,
                                                 .ActionPaths = {New ActionPath With {.RootPath = Root, .ActionResult = ActionPath.ActionResults.Busy, .FtpProperties = Ftp}}}
        Return Agent.FileIOFileTaskRequest(Request, True, 30000)
    End Function

    <Fact>
    Public Sub FtpPathIsCheckedListedRenamedAndDeletedThroughTheStandIn()
        Dim Folder = NewFolder()
        IO.File.WriteAllText(Folder & "a.txt", "a")
        Dim Ftp As MELRADEXFtpProperties = Nothing
        Using Server = StartFtpServer(Folder, Ftp)
            Try
                Dim Agent = StartFileIOService()
                ' A file that exists gives Success, and a missing one gives NotFound rather than a
                ' failure.
                Assert.Equal(ActionPath.ActionResults.Success, Run(Agent, FileTaskRequest.ActionRequests.FileExists, "/", "a.txt", Ftp).ActionPaths(0).ActionResult)
                Assert.Equal(ActionPath.ActionResults.NotFound, Run(Agent, FileTaskRequest.ActionRequests.FileExists, "/", "missing.txt", Ftp).ActionPaths(0).ActionResult)
                Dim Find As New MELRADEXFindData With {.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.FindFirst, .IsFTPPath = True, .FtpProperties = Ftp,
                                                       .SearchPath = New MELRADEXPathInfo("/*"), .ServerName = "127.0.0.1"}
                Dim Listed = Run(Agent, FileTaskRequest.ActionRequests.FindData, "/", "", Ftp, Find)
                Assert.Equal({"a.txt"}, Listed.FindData.FindDataMembers.Select(Function(m) m.FileName))
                ' A rename within its folder goes ahead; a move to another folder is refused.
                IO.Directory.CreateDirectory(Folder & "sub")
                ' A rename takes two paths: the source at index 0, flagged IsSourcePath, and a
                ' destination at IdxPath 1 that carries NewFileName and starts as Unknown.
                Dim Rename = Sub(Name As String, NewName As String)
                                 Dim Request As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.RenameFile, .Subfolder = "", .PrimaryFileName = Name, .SourcePathIdx = 0,
                                     .ActionPaths = {New ActionPath With {.IsSourcePath = True, .RootPath = "/", .ActionResult = ActionPath.ActionResults.Busy, .FtpProperties = Ftp},
                                                     New ActionPath With {.IdxPath = 1, .RootPath = "/", .NewFileName = NewName, .ActionResult = ActionPath.ActionResults.Unknown,
                                                                          .FtpProperties = Ftp, .SuperOpenParams = New MELRADEXFileRequest2}}}
                                 Agent.FileIOFileTaskRequest(Request, True, 30000)
                             End Sub
                Rename("a.txt", "b.txt")
                Assert.True(IO.File.Exists(Folder & "b.txt"))
                ' Moving into sub must leave b.txt where it was.
                Rename("b.txt", "sub/c.txt")
                Assert.True(IO.File.Exists(Folder & "b.txt"))
                Dim Deleted = Run(Agent, FileTaskRequest.ActionRequests.DeleteFile, "/", "b.txt", Ftp)
                Assert.Equal(ActionPath.ActionResults.Success, Deleted.ActionPaths(0).ActionResult)
                Assert.False(IO.File.Exists(Folder & "b.txt"))
            Finally
                ' Kill in Finally ends the python process even when an assertion fails; Using then
                ' releases the Process object.
                Server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CopyToAnAgentThatCantBeReachedFailsThatDestination()
        Dim Folder = NewFolder()
        IO.File.WriteAllText(Folder & "a.txt", "a")
        Dim Local = MachineName.LocalMachine.ComputerName
        ' A copy from a local folder to two paths, where the destination names an agent that does
        ' not exist.
        Dim Request As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.OpenCopy, .Subfolder = "", .PrimaryFileName = "a.txt", .SourcePathIdx = 0, .OriginComServerName = Local,
            .ActionPaths = {New ActionPath With {.IsSourcePath = True, .RootPath = Folder, .ComServerName = Local, .ActionResult = ActionPath.ActionResults.Busy, .SuperOpenParams = New MELRADEXFileRequest2},
                            New ActionPath With {.IdxPath = 1, .RootPath = NewFolder(), .ComServerName = "nosuchagent", .ActionResult = ActionPath.ActionResults.Busy, .SuperOpenParams = New MELRADEXFileRequest2}}}
        Dim Copied = StartFileIOService().FileIOFileTaskRequest(Request, True, 30000)
        ' Only the unreachable destination is checked; its result must be Failed_Will_Not_Copy.
        Assert.Equal(ActionPath.ActionResults.Failed_Will_Not_Copy, Copied.ActionPaths(1).ActionResult)
    End Sub

    ''' <summary>A console's callback, which keeps the browse reply.</summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class BrowseCallback
        Implements IFileIOCallback
        ''' <summary>
        ''' BrowseResponse stores the reply and then sets Done. The class's callback behavior lets
        ''' that happen on a WCF thread while the test thread blocks on Done.
        ''' </summary>
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Public Reply As BrowseRequest

        Public Sub FileIOResponse(Request As FileTaskRequest) Implements IFileIOCallback.FileIOResponse
        End Sub
        Public Sub BrowseResponse(Request As BrowseRequest) Implements IFileIOCallback.BrowseResponse
            Reply = Request
            Done.Set()
        End Sub
        Public Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOCallback.CallbackConnectionStatus
        End Sub
    End Class

    <Fact>
    Public Sub BrowseListsAFolderBackThroughTheCallersCallback()
        Dim Folder = NewFolder()
        IO.Directory.CreateDirectory(Folder & "sub")
        IO.File.WriteAllText(Folder & "a.txt", "a")
        Dim Port As Integer
        StartFileIOService(Port)
        Dim Callback As New BrowseCallback
        ' The callback object goes into the InstanceContext, so the service can call
        ' BrowseResponse back on this channel. As in the address the service listens at, the
        ' service name is followed by the encryption type's number.
        Dim Factory As New DuplexChannelFactory(Of IFileIOService)(New InstanceContext(Callback), ServiceConfig.CreateBinding(Nothing, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.None, 1 << 24, True, 0),
                                                                  $"net.tcp://localhost:{ServicePort(Port, 1)}/{ServiceConfig.ServiceName_FileIOService}{CInt(MFTEnums.EncryptionTypes.None)}")
        Dim Channel = Factory.CreateChannel()
        ' Inside this scope the channel's context is OperationContext.Current. The two headers are
        ' set there before ConnectToService, which has to come before the browse.
        Using New OperationContextScope(CType(Channel, IContextChannel))
            MELRADEXMsgHeader(Of Guid).Current("SourceId") = Guid.NewGuid
            MELRADEXMsgHeader(Of String).Current("SourceMachine") = MachineName.LocalMachineName
            Channel.ConnectToService(MELRADEXCommon.MELRADEXProgramIds.SyncCmd, "", Guid.Empty, "", New FileIOConnectData With {.VersionString = "1.0.0.0", .ComputerName = MachineName.LocalMachineName})
            ' BrowseWithReply returns nothing itself; the listing of Folder comes back through
            ' BrowseResponse.
            Channel.BrowseWithReply(New BrowseRequest With {.RequestType = BrowseRequest.RequestTypes.FileStarted, .Path = Folder})
        End Using
        ' The wait is capped at 30 seconds, and the factory is aborted rather than closed once the
        ' reply is in.
        Assert.True(Callback.Done.WaitOne(30000))
        Factory.Abort()
        ' The folder must come ahead of the file, though "a.txt" sorts first by name.
        Assert.Equal({"sub", "a.txt"}, Callback.Reply.EnumeratedObjects.Cast(Of MELRADEXFindDataMember).Select(Function(m) m.FileName))
    End Sub

    <Fact>
    Public Sub LocalDeleteStopsAtItsWindowsCallAndReturnsTheError()
        Dim Folder = NewFolder()
        IO.File.WriteAllText(Folder & "a.txt", "a")
        ' The local delete goes through a Windows call that fails here. The test expects
        ' ActionFailed with that call named in ResultExData, and the file left in place.
        Dim Deleted = Run(StartFileIOService(), FileTaskRequest.ActionRequests.DeleteFile, Folder, "a.txt", Nothing)
        Assert.Equal(ActionPath.ActionResults.ActionFailed, Deleted.ActionPaths(0).ActionResult)
        Assert.Contains("DeleteFile", Deleted.ActionPaths(0).ResultExData.Message)
        Assert.True(IO.File.Exists(Folder & "a.txt"))
    End Sub

    <Fact>
    Public Sub ArchiveNameIsNotReturnedWhenItsCheckFails()
        NewCommon()
        ' JobStateItem and FileTask are reached by name through reflection, so the flags include
        ' non-public instance constructors and methods.
        Const Inner As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance
        Dim Asm = GetType(FileIOService).Assembly
        ' A FileTask is built on a JobStateItem made from a new Guid.
        Dim JobState = Activator.CreateInstance(Asm.GetType("GalveZo.JobStateItem"), Inner, Nothing, {Guid.NewGuid}, Nothing)
        Dim Task = Activator.CreateInstance(Asm.GetType("GalveZo.FileTask"), Inner, Nothing, {JobState}, Nothing)
        ' The check of each name reaches kernel32, which fails under Mono as unreachable storage does.
        Dim Failed = Assert.Throws(Of Reflection.TargetInvocationException)(
            Sub() Task.GetType.GetMethod("ArchiveBuildUniqueName", Inner).Invoke(Task, {New ActionPath With {.ArchiveVersion = 5}, NewFolder() & "a.txt", MELRADEXEnums.ArchInternalTypes.Deleted, 5}))
        ' Invoke wraps what the method throws in TargetInvocationException. The inner exception
        ' must be a TypeLoadException or a type derived from it, such as DllNotFoundException or
        ' EntryPointNotFoundException.
        Assert.IsAssignableFrom(Of TypeLoadException)(Failed.InnerException)
    End Sub
End Class
