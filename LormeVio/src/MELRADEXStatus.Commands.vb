Imports System.ServiceModel
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports ValriRiaLib
Imports ZendaTec

Partial Public Class MELRADEXStatus

    ''' <summary>Seconds SendCommand waits for the subscriber to answer a command.</summary>
    Private Const CommandAnswerSeconds As Integer = 60
    ''' <summary>Key is the RequestId of a command SendCommand waits for; the value is its answer, Nothing until it comes.</summary>
    Private ReadOnly m_CommandAnswers As New Dictionary(Of Guid, CommandRequest)

    ''' <summary>The status service of this computer's agent, on the agent configuration of clsValriRia; StartService opens it.</summary>
    Public Sub New(ByVal CallersMELRADEXCommon As MELRADEXCommon, ByVal clsValriRia As ValriRia)
        ModuleName = "MELRADEXStatus"
        cMELRADEX = CallersMELRADEXCommon
        m_clsMELRADEX = cMELRADEX
        m_clsValriRia = clsValriRia
        m_ServiceLogTaskId = ServiceConfig.ServiceName_StatusService
        m_ServiceStartTime = Date.UtcNow
        ' m_SyncLock guards m_Subscriptions, each subscription's queues, m_TimerBusy and the
        ' timer's interval. m_Lock_Activations guards the licence counts and
        ' m_SyncEndpointActivations.
        m_SyncLock = New Object
        m_Lock_Activations = New Object
        m_Subscriptions = New Dictionary(Of Guid, Subscription)
        m_SyncEndpointActivations = New Dictionary(Of String, MELRADEX_ActiveMachine)
        ' AutoReset is off, so the timer fires once per Start and m_Timer_Elapsed starts it again
        ' from its Finally. 1000 ms is the normal round; SendCommand shortens it to 15 ms for a
        ' single round.
        m_Timer = New Timers.Timer(1000) With {.AutoReset = False}
    End Sub

    ''' <summary>
    ''' Hands Command to the subscriber that is to carry it out: the job Command.JobId, else the
    ''' scheduler of Command.DBGuid; waits for its answer and returns it in Command.
    ''' </summary>
    Public Function SendCommand(ByRef Command As CommandRequest) As MELRADEXExceptionData Implements IMELRADEXStatus.SendCommand
        Dim lRoutineId As Integer
        Dim RequestId As Guid
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            lRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendCommand", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CommandType={0}, JobId={1}, DBGuid={2}, CommandText={3}", Command.CommandType, Command.JobId, Command.DBGuid, Command.CommandText))
            ' A caller that sets no RequestId gets a new one. The id is the key its answer is
            ' matched by, and it reaches the caller through the ByRef Command.
            If Command.RequestId = Guid.Empty Then Command.RequestId = Guid.NewGuid
            RequestId = Command.RequestId
            Dim DBGuid As Guid = Command.DBGuid
            SyncLock m_SyncLock
                Dim Target As Subscription = Nothing
                ' A command with a JobId goes to the subscription keyed by that JobId. Without
                ' one, it goes to the first subscriber that asked for scheduler status and whose
                ' DBGuid matches. An empty DBGuid on either side matches any database, and the
                ' enumeration order of m_Subscriptions decides between several matches.
                If Command.JobId <> Guid.Empty Then
                    m_Subscriptions.TryGetValue(Command.JobId, Target)
                Else
                    Target = m_Subscriptions.Values.FirstOrDefault(Function(s) (s.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.SchedulerStatus) <> 0 AndAlso
                                                                       (s.Request.DBGuid = DBGuid OrElse s.Request.DBGuid = Guid.Empty OrElse DBGuid = Guid.Empty))
                End If
                ' Thrown inside the Try, so the caller gets it back as the returned exception
                ' data, not as an exception.
                If Target Is Nothing Then Throw New MELRADEXException(cMELRADEX, Nothing, 0, String.Format("No job or scheduler for the command is connected to the status service on {0}. ", MachineName.LocalMachine.ComputerName), EventSeverity.SysError)
                SyncLock m_CommandAnswers
                    ' The answer slot is made before the command is queued. An answer that comes
                    ' back before the wait below begins still finds its key in
                    ' SendCommandCompletion.
                    m_CommandAnswers(RequestId) = Nothing
                End SyncLock
                If Target.Commands Is Nothing Then Target.Commands = New Queue(Of CommandRequest)
                Target.Commands.Enqueue(Command)
                ' The timer is restarted at 15 ms so the command goes out almost at once. While a
                ' round runs (m_TimerBusy) the timer is left stopped, because that round's Finally
                ' starts it again with the 15 ms interval set here.
                If m_Timer.Enabled Then m_Timer.Stop()
                m_Timer.Interval = 15
                If Not m_TimerBusy Then m_Timer.Start()
            End SyncLock
            ' The deadline is 60 seconds (CommandAnswerSeconds) from now. Each Wait gets only the
            ' time left, so repeated wake-ups don't stretch the total.
            Dim Answered As Date = Date.UtcNow.AddSeconds(CommandAnswerSeconds)
            SyncLock m_CommandAnswers
                ' Monitor.Wait gives up the lock while waiting. SendCommandCompletion wakes every
                ' waiter with PulseAll, so each loop checks that its own slot was filled and
                ' otherwise waits again.
                While m_CommandAnswers(RequestId) Is Nothing AndAlso Date.UtcNow < Answered
                    Threading.Monitor.Wait(m_CommandAnswers, Answered - Date.UtcNow)
                End While
                ' Still Nothing means the deadline passed. The Finally then removes the slot, and
                ' an answer arriving later is only logged by SendCommandCompletion.
                If m_CommandAnswers(RequestId) Is Nothing Then Throw New MELRADEXException(cMELRADEX, Nothing, 0, "The command was not answered. ", EventSeverity.SysError)
                ' The caller's Command is replaced by the subscriber's answer object, whose ExData
                ' is the result.
                Command = m_CommandAnswers(RequestId)
            End SyncLock
            Return Command.ExData
        Catch ex As Exception
            MELRADEX_AssertErrAttach(source:=ex)
            Return New MELRADEXExceptionData(ex)
        Finally
            ' Runs on every path, also when no target was found; removing a key that isn't there
            ' does nothing.
            SyncLock m_CommandAnswers
                m_CommandAnswers.Remove(RequestId)
            End SyncLock
            cMELRADEX.MELRADEX_RoutinePop(lRoutineId)
        End Try
    End Function

    ''' <summary>The answer of a subscriber to a command SendCommand handed it.</summary>
    Public Function SendCommandCompletion(ByVal Command As CommandRequest) As MELRADEXExceptionData Implements IMELRADEXStatus.SendCommandCompletion
        ' Only an answer that someone still waits for is stored. It comes both from a subscriber's
        ' reply and from SendToSubscriber when delivery failed.
        SyncLock m_CommandAnswers
            If m_CommandAnswers.ContainsKey(Command.RequestId) Then
                m_CommandAnswers(Command.RequestId) = Command
                Threading.Monitor.PulseAll(m_CommandAnswers)
            ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Nobody waits for the answer to RequestId=" & Command.RequestId.ToString)
            End If
        End SyncLock
        ' Nothing is returned in both cases, so a subscriber whose answer was unclaimed sees no
        ' error.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a newly constructed StatusServiceStatus; no state of this service is put into it.
    ''' </summary>
    Public Function GetServiceStatus() As StatusServiceStatus Implements IMELRADEXStatus.GetServiceStatus
        Return New StatusServiceStatus
    End Function

    ''' <summary>
    ''' Saves the status a publisher sent in its subscription's current status, and its locks in
    ''' PublisherLockStatus. True when the status changed.
    ''' </summary>
    Private Function SavePublisherStatus(ByVal Info As PublisherInfo, ByVal Publisher As Subscription) As Boolean
        With Publisher
            CopyStatus(Info, .PublisherCurrentStatus)
            ' CopyStatus leaves StatusChange alone. The incoming bits are ORed in so that bits
            ' from earlier sends stay set: bits 1 and then 4 leave 5.
            .PublisherCurrentStatus.StatusChange = .PublisherCurrentStatus.StatusChange Or Info.StatusChange
            .PublisherDetailLevel = Info.PublisherDetailLevel
            If Info.LockStatuses IsNot Nothing Then
                For Each Lock As LockStatus In Info.LockStatuses
                    ' Locks are kept per LockId. One flagged Delete is removed, and a missing id
                    ' is ignored; any other lock is added or replaces the one kept.
                    If (Lock.Flags And LockStatus.LockStatus_Flags.Delete) <> 0 Then .PublisherLockStatus.Remove(Lock.LockId) Else .PublisherLockStatus(Lock.LockId) = Lock
                Next
            End If
        End With
        ' Decided by the incoming change flags only, not by whether the saved status really
        ' differed.
        Return Info.StatusChange <> PublisherInfo.StatusChangeFlags.None
    End Function

    ''' <summary>
    ''' Keeps for the subscriber Item what it asked for of a published status: the object change,
    ''' and the status of the job (its whole current status when the publisher's changed), to be
    ''' sent at the timer's next round.
    ''' </summary>
    Private Sub UpdateStatusForSubscriber(ByVal Item As Subscription, ByVal Info As PublisherInfo, ByVal PublisherChanged As Boolean, ByVal Publisher As Subscription)
        With Item.Request
            ' Subscriber filters: a JobId limits the subscriber to that job's publisher, and a
            ' DBGuid limits it to that database. An empty DBGuid on either side lets the status
            ' through.
            If .JobId <> Guid.Empty AndAlso .JobId <> Info.JobId Then Exit Sub
            If .DBGuid <> Guid.Empty AndAlso Info.DBGuid <> Guid.Empty AndAlso .DBGuid <> Info.DBGuid Then Exit Sub
            ' An object change is queued only when the publisher sent one and flagged
            ' ObjectChange, and the subscriber asked for ObjectChanges. Every change is queued;
            ' none are merged.
            If Info.ObjectChange IsNot Nothing AndAlso (Info.StatusChange And PublisherInfo.StatusChangeFlags.ObjectChange) <> 0 AndAlso
               (.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ObjectChanges) <> 0 Then
                If Item.ObjectChanges Is Nothing Then Item.ObjectChanges = New Queue(Of ObjectChange)
                Item.ObjectChanges.Enqueue(Info.ObjectChange)
                Item.ChangesPending = True
            End If
            ' A status package is due when any change bit other than ObjectChange is set and the
            ' subscriber wants some detail besides ObjectChanges and LicenseCheck.
            If (Info.StatusChange And Not PublisherInfo.StatusChangeFlags.ObjectChange) <> 0 AndAlso
               (.DetailsNeeded And Not (SubscribeRequest.StatusDetailFlags.ObjectChanges Or SubscribeRequest.StatusDetailFlags.LicenseCheck)) <> 0 Then
                If Item.PublisherStatus Is Nothing Then Item.PublisherStatus = New Dictionary(Of Guid, StatusPackage)
                Dim Package As StatusPackage = Nothing
                ' There is one package per JobId. Several publishes from one job before the next
                ' round fold into the same package, the later one overwriting part by part.
                If Not Item.PublisherStatus.TryGetValue(Info.JobId, Package) Then
                    Package = New StatusPackage
                    Item.PublisherStatus.Add(Info.JobId, Package)
                End If
                ' When PublisherChanged is set, the package gets the publisher's accumulated
                ' current status; otherwise it gets only what this publish carried.
                CopyStatus(If(PublisherChanged AndAlso Publisher IsNot Nothing, Publisher.PublisherCurrentStatus, Info), Package)
                Item.ChangesPending = True
            End If
        End With
    End Sub

    ''' <summary>Copies the identity of From, its messages, and each of its parts that is there, into Into.</summary>
    Private Shared Sub CopyStatus(ByVal From As StatusPackage, ByVal Into As StatusPackage)
        With Into
            .JobId = From.JobId : .DBGuid = From.DBGuid : .ScheduleId = From.ScheduleId : .RuleSetId = From.RuleSetId : .Flags = From.Flags
            .PublisherMachine = From.PublisherMachine : .PublisherType = From.PublisherType
            ' Messages and ScanSubFolder are taken unconditionally. The parts below are taken only
            ' when present, so a publish that omits a part keeps the one Into already had.
            .Messages = From.Messages : .ScanSubFolder = From.ScanSubFolder
            If From.JobStatus IsNot Nothing Then .JobStatus = From.JobStatus
            If From.JobStatistics IsNot Nothing Then .JobStatistics = From.JobStatistics
            If From.RelationStatistics IsNot Nothing Then .RelationStatistics = From.RelationStatistics
            If From.DBConnectInfo IsNot Nothing Then .DBConnectInfo = From.DBConnectInfo
            If From.FileActionStatuses IsNot Nothing Then .FileActionStatuses = From.FileActionStatuses
            If From.PendingActions IsNot Nothing Then .PendingActions = From.PendingActions
            If From.QueuedForRetry IsNot Nothing Then .QueuedForRetry = From.QueuedForRetry
            If From.LockStatuses IsNot Nothing Then .LockStatuses = From.LockStatuses
        End With
    End Sub

    ''' <summary>
    ''' Sends each subscriber what waits for it (object changes, status packages, commands, a
    ''' publisher's new needs), exchanges the licences of Sync clients when due, and goes on while
    ''' there are subscribers. A subscriber that can't be reached is dropped.
    ''' </summary>
    Private Sub m_Timer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        Dim lRoutineId As Integer
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            lRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_Timer_Elapsed", -2)
            Dim Items As List(Of Subscription)
            ' Subscriptions are listed under the lock and then served without it, so slow
            ' callbacks don't hold up SendCommand or publishers.
            SyncLock m_SyncLock
                m_TimerBusy = True
                ' Back to the normal 1-second round after a 15 ms kick from SendCommand.
                m_Timer.Interval = 1000
                Items = m_Subscriptions.Values.ToList
            End SyncLock
            If m_NeedClientLicenseExchange Then
                ' Cleared before sending, so a new request for an exchange that arrives during
                ' SendLicenseUpdates is kept for the next round.
                m_NeedClientLicenseExchange = False
                SendLicenseUpdates()
            End If
            For Each Item As Subscription In Items
                SendToSubscriber(Item)
            Next
        Catch ex As Exception
            MELRADEX_AssertErrAttach(source:=ex)
        Finally
            SyncLock m_SyncLock
                m_TimerBusy = False
                ' The next round starts only while there are subscribers or a licence exchange is
                ' pending. Otherwise the timer stays stopped until something starts it again, as
                ' SendCommand does.
                If m_Subscriptions.Count > 0 OrElse m_NeedClientLicenseExchange Then m_Timer.Start()
            End SyncLock
            cMELRADEX.MELRADEX_RoutinePop(lRoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Pending items are taken out and their queues emptied under m_SyncLock. The callbacks then
    ''' run outside the lock, in this order: object changes, status packages, commands, publisher
    ''' request.
    ''' </summary>
    Private Sub SendToSubscriber(ByVal Item As Subscription)
        Dim Changes As ObjectChange() = Nothing
        Dim Packages As StatusPackage() = Nothing
        Dim Commands As CommandRequest() = Nothing
        Dim Needs As PublisherRequest = Nothing
        SyncLock m_SyncLock
            If Item.ObjectChanges IsNot Nothing Then Changes = Item.ObjectChanges.ToArray : Item.ObjectChanges.Clear()
            If Item.PublisherStatus IsNot Nothing AndAlso Item.PublisherStatus.Count > 0 Then Packages = Item.PublisherStatus.Values.ToArray : Item.PublisherStatus.Clear()
            If Item.Commands IsNot Nothing Then Commands = Item.Commands.ToArray : Item.Commands.Clear()
            If Item.PublisherNeedsRefresh Then
                Item.PublisherNeedsRefresh = False
                ' A publisher that needs new instructions always gets Information and
                ' ObjectChanges. On top come the details that every other subscriber watching all
                ' jobs or this publisher's job (Item.Key) asked for, ORed together: wants of 8 and
                ' 16 add 24.
                Needs = New PublisherRequest With {.DetailsNeeded = SubscribeRequest.StatusDetailFlags.Information Or SubscribeRequest.StatusDetailFlags.ObjectChanges}
                For Each s As Subscription In m_Subscriptions.Values
                    If s IsNot Item AndAlso (s.Request.JobId = Guid.Empty OrElse s.Request.JobId = Item.Key) Then Needs.DetailsNeeded = Needs.DetailsNeeded Or s.Request.DetailsNeeded
                Next
            End If
            ' Reset here even though delivery below may still fail.
            Item.ChangesPending = False
        End SyncLock
        Try
            If Changes IsNot Nothing Then
                For Each Change As ObjectChange In Changes
                    Item.CallbackContext.CallbackObjectChange(Change)
                Next
            End If
            If Packages IsNot Nothing Then Item.CallbackContext.CallbackStatusPackages(Packages)
            If Commands IsNot Nothing Then
                For Each Command As CommandRequest In Commands
                    Item.CallbackContext.CallbackCommand(Command)
                Next
            End If
            If Needs IsNot Nothing Then Item.CallbackContext.CallbackPublisherRequest(Needs)
            ' Set only when every callback succeeded.
            Item.LastMsgSent = Date.UtcNow
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(source:=ex, clearerr:=True)
            ' Commands already taken from the queue are answered with the delivery error. Each
            ' waiting SendCommand then returns at once instead of after its 60 seconds.
            If Commands IsNot Nothing Then
                For Each Command As CommandRequest In Commands
                    Command.ExData = New MELRADEXExceptionData(ex)
                    SendCommandCompletion(Command)
                Next
            End If
            ' Other items taken above are not queued again. DropSubscription keeps the
            ' subscriptions of services.
            DropSubscription(Item.Key, Item.Request.SubscriberType)
        End Try
    End Sub

    ''' <summary>Closes the service's host and opens it again from the agent configuration, once the call that asked for it is answered.</summary>
    Private Sub RestartServices()
        ' Runs on another task so the calling operation can return before the host closes. The
        ' one-second sleep is only a delay, not a handshake, and errors are only logged.
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         cMELRADEX.MELRADEX_Sleep(1000)
                                         m_ServiceHost.Close()
                                         StartService(GetType(IMELRADEXStatus), ServiceName, m_clsValriRia)
                                     Catch ex As Exception
                                         MELRADEX_AssertErrAttach(source:=ex)
                                     End Try
                                 End Sub)
    End Sub

    ''' <summary>
    ''' Only a first call with disposing True stops the timer and closes the host. A call with
    ''' False, or any later call, only sets the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                m_Timer.Stop()
                m_Timer.Dispose()
                If m_ServiceHost IsNot Nothing Then
                    Try
                        ' The host gets five seconds to close; if closing throws, it is aborted so
                        ' its channels are torn down anyway.
                        m_ServiceHost.Close(TimeSpan.FromSeconds(5))
                    Catch ex As Exception
                        m_ServiceHost.Abort()
                    End Try
                End If
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
