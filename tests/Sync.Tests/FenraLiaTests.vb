Imports System.Net
Imports System.Net.Sockets
Imports FenraLia
Imports ZendaTec

''' <summary>
''' Tests of MELRADEXSql against endpoints on the loopback address: a port where nothing listens,
''' TCP listeners that accept and close at once, and a UDP socket on 1434 that answers as the SQL
''' Server Browser. Browse replies are collected through the callback passed to the constructor.
''' </summary>
Public Class FenraLiaTests
    ''' <summary>An instance on this machine at a port where nothing listens.</summary>
    Private Shared Function ClosedInstance() As String
        ' Port 0 lets the system pick a free port. Stopping the listener leaves that port closed,
        ' and "host,port" is SQL Server's form for an instance reached at a TCP port.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return "127.0.0.1," & Port
    End Function

    <Fact>
    Public Sub AServerThatCannotBeReachedIsReportedAsEachCallerExpects()
        Dim Common = NewCommon()
        Dim Instance = ClosedInstance()
        Dim Win = MELRADEXSql.DBAuthenticationCodes.WindowsAuth
        Dim Replies As New Concurrent.ConcurrentBag(Of BrowseRequest)
        ' Each caller reports failure its own way, so each needs its own slot.
        Dim BackupEx As Exception = Nothing, RestoreEx As MELRADEXException = Nothing, RecoverEx As MELRADEXException = Nothing
        ' Verified starts True, so the assertion shows VerifyBackup itself returned False.
        Dim Verified As Boolean = True
        Dim Folder = NewFolder()
        ' The connection waits out its 30-second timeout, so the callers run side by side.
        Task.WaitAll(
            Task.Run(Sub() BackupEx = Record.Exception(Function() New MELRADEXSql(Common, Nothing).DoBackup("Sales", Instance, Win, MELRADEXSql.BackupTypes.Full, Folder & "Sales.bak", Nothing))),
            Task.Run(Sub() Call New MELRADEXSql(Common, Nothing).DoRestore("Sales", MELRADEXSql.BackupTypes.Full, Folder & "Sales.bak", Instance, Win, RestoreEx, Nothing, MELRADEXSql.RecoveryState.Recovery)),
            Task.Run(Sub() Call New MELRADEXSql(Common, Nothing).RecoverDatabase("Sales", Instance, Win, RecoverEx)),
            Task.Run(Sub() Verified = New MELRADEXSql(Common, Nothing).VerifyBackup("Sales", Folder & "Sales.bak", Instance, Win, "", Nothing)),
            Task.Run(Sub() Call New MELRADEXSql(Common, AddressOf Replies.Add).Browse(Instance, Guid.NewGuid)))
        ' DoBackup throws, DoRestore and RecoverDatabase hand their exception back through the
        ' ByRef argument, VerifyBackup returns False, and Browse sends exactly one
        ' RecordsCompleted reply that carries ExceptionData.
        Assert.NotNull(BackupEx)
        Assert.NotNull(RestoreEx)
        Assert.NotNull(RecoverEx)
        Assert.False(Verified)
        Dim Reply = Assert.Single(Replies)
        Assert.Equal(BrowseRequest.RequestTypes.RecordsCompleted, Reply.RequestType)
        Assert.NotNull(Reply.ExceptionData)
    End Sub

    <Fact>
    Public Sub AnOperationOnAnotherInstanceThanTheListedOneConnectsToThatInstance()
        Dim Common = NewCommon()
        ' Two instances on this machine that take each connection and close it at once.
        Dim Listeners = {New TcpListener(IPAddress.Loopback, 0), New TcpListener(IPAddress.Loopback, 0)}
        ' Each flag is set by its listener's accept loop, so the test can tell which instance a
        ' call reached.
        Dim Reached(1) As Boolean
        For i = 0 To 1
            ' Each lambda captures its own copy of the index rather than the loop variable.
            Dim n = i
            Listeners(n).Start()
            Task.Run(Sub()
                         Try
                             ' The loop accepts until Stop makes AcceptTcpClient throw
                             ' SocketException or ObjectDisposedException. Both are caught, so the
                             ' task ends quietly.
                             Do
                                 Dim Client = Listeners(n).AcceptTcpClient()
                                 Reached(n) = True
                                 Client.Close()
                             Loop
                         Catch ex As SocketException
                         Catch ex As ObjectDisposedException
                         End Try
                     End Sub)
        Next
        Dim Instances = Listeners.Select(Function(l) "127.0.0.1," & CType(l.LocalEndpoint, IPEndPoint).Port).ToArray
        Dim Sql As New MELRADEXSql(Common, Nothing)
        Dim Failure As MELRADEXException = Nothing
        ' The first instance's connection, and its name as a read of its database list leaves it.
        Sql.RecoverDatabase("Sales", Instances(0), MELRADEXSql.DBAuthenticationCodes.WindowsAuth, Failure)
        ' The stored instance name is set to the first instance and its flag is cleared. A
        ' connection to listener 1 alone then shows that the call used the instance it was given,
        ' not the stored name.
        Sql.SQLServerInstanceName = Instances(0)
        Reached(0) = False
        Sql.RecoverDatabase("Sales", Instances(1), MELRADEXSql.DBAuthenticationCodes.WindowsAuth, Failure)
        ' Stopping the listeners also ends their accept loops.
        Array.ForEach(Listeners, Sub(l) l.Stop())
        Assert.True(Reached(1))
        Assert.False(Reached(0))
    End Sub

    <Fact>
    Public Sub InstancesOfThisMachineComeBackInBlocksUntilTheLastRange()
        Dim Common = NewCommon()
        ' This machine's SQL Server Browser, answering with three instances.
        Using Browser As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            Dim Answer = Task.Run(Sub()
                                      Dim From As New IPEndPoint(IPAddress.Any, 0)
                                      ' Exactly two queries are answered: one for the block
                                      ' request and one for the one-pass browse. Answer.Wait below
                                      ' therefore also shows that the next-block request sent no
                                      ' query of its own.
                                      For i = 1 To 2
                                          Browser.Receive(From)
                                          ' Each instance is a list of name;value pairs, and
                                          ' instances are separated by ";;". The third instance
                                          ' has no tcp entry.
                                          Dim Data = Text.Encoding.ASCII.GetBytes("ServerName;HOST;InstanceName;MSSQLSERVER;IsClustered;No;Version;15.0.2000.5;tcp;1433;;" &
                                              "ServerName;HOST;InstanceName;SALES;IsClustered;Yes;Version;16.0.1000.6;tcp;50001;;ServerName;HOST;InstanceName;HR;IsClustered;No;Version;14.0.1000.169;;")
                                          ' The reply starts with byte 5, then the data length as
                                          ' two bytes, low byte first; a length of 300 would give
                                          ' 44 and 1.
                                          Dim Reply = {CByte(5), CByte(Data.Length And 255), CByte(Data.Length >> 8)}.Concat(Data).ToArray
                                          Browser.Send(Reply, Reply.Length, From)
                                      Next
                                  End Sub)
            Dim Replies As New List(Of BrowseRequest)
            Dim Sql As New MELRADEXSql(Common, AddressOf Replies.Add)
            ' A local-only block of two gets the first two instances and is not the last range.
            Sql.ProcessBrowseRequest(New BrowseRequest With {.RequestType = BrowseRequest.RequestTypes.GetSQLSrvBlock, .Flags = BrowseRequest.BrowseFlags.LocalOnly, .NumberToReturn = 2})
            ' The next block of two finds one instance left, so it comes back flagged LastRange.
            Sql.ProcessBrowseRequest(New BrowseRequest With {.RequestType = BrowseRequest.RequestTypes.GetNextSQLSrv, .NumberToReturn = 2})
            ' The default instance MSSQLSERVER is named by the host alone, and a named instance by
            ' host\instance.
            Assert.Equal({"HOST", "HOST\SALES"}, Replies(0).EnumeratedObjects.Cast(Of MELRADEXSQLServer).Select(Function(s) s.Name))
            Assert.False(Replies(0).Flags.HasFlag(BrowseRequest.BrowseFlags.LastRange))
            Dim Last = CType(Assert.Single(Replies(1).EnumeratedObjects), MELRADEXSQLServer)
            Assert.Equal("HR", Last.Instance)
            Assert.True(Replies(1).Flags.HasFlag(BrowseRequest.BrowseFlags.LastRange))

            ' The file I/O service's one-pass browse gets all three at once.
            Replies.Clear()
            ' An empty server name makes Browse return every instance in one InstancesCompleted
            ' reply.
            Call New MELRADEXSql(Common, AddressOf Replies.Add).Browse("", Guid.NewGuid)
            Assert.True(Answer.Wait(5000))
            Assert.Equal(BrowseRequest.RequestTypes.InstancesCompleted, Replies(0).RequestType)
            Assert.Equal(3, Replies(0).EnumeratedObjects.Length)
            ' Index 1 is SALES, the instance answered with IsClustered;Yes.
            Assert.True(CType(Replies(0).EnumeratedObjects(1), MELRADEXSQLServer).IsClustered)
        End Using
    End Sub

    <Fact>
    Public Sub ARequestOfAnotherKindComesBackWithAnError()
        Dim Replies As New List(Of BrowseRequest)
        ' RecordsCompleted is not a request ProcessBrowseRequest serves. It still sends one reply,
        ' with no objects and with ExceptionData set.
        Call New MELRADEXSql(NewCommon(), AddressOf Replies.Add).ProcessBrowseRequest(New BrowseRequest With {.RequestType = BrowseRequest.RequestTypes.RecordsCompleted})
        Assert.Null(Assert.Single(Replies).EnumeratedObjects)
        Assert.NotNull(Replies(0).ExceptionData)
    End Sub
End Class
