' Connection bookkeeping for the file IO service. It logs incoming connection status and saves the
' caller's OperationContext, refreshes the activity time of remote copy block tasks when they are
' pinged, and picks the ComServiceItem and callback SourceId a FileTaskRequest is sent through,
' rewriting the request into a forward when needed. It also builds the exception reported when a
' send loses its connection, and removes a finished job's state. The shared state is m_JobStates
' under JobStatesLock and m_CopyBlockTasksForRemotes under m_CopyBlockTasksLock, while
' m_UNCPathJobKeysToRelease and m_DelayedCopyProgress are each locked on themselves.
' cMELRADEX.LogTaskId is set before logging so that messages carry the job or service tag.
Imports MELRADEXEnumLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports FenraLia
Imports FTPCo = FTPClientActions
Imports SftpCo = SFTPClientActions

Imports ZendaTec
Imports ZendaTec.cMELRADEXEncryptor
Imports ZendaTec.MELRADEXFileIOEnums
Imports ZendaTec.FileIOCallback
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.cFileIOComServiceSet

Imports MELRADEXBrowseLib
Imports DallaTix
Imports System.ServiceModel
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports System.Text


Imports MFTEnums = MELRADEXEnumLib.MFTEnums
Imports ZendaTec.SQLUtilities


Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IFileIOService, IUdpFileIOService, IDisposable

#Region "Data items"

    ''' <summary>
    ''' Records who reported a connection status by reading SourceId, SessionId and SourceMachine
    ''' from the message headers, then logging them with the status text.
    ''' </summary>
    Private Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus, IsOneWay As Boolean)
        Dim ThisMethod As String
        Dim item As ComServiceItem
        Dim ActionId As Integer
        Dim SessionId As String
        Dim SourceMachine As String
        Dim SourceId As Guid

        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            ThisMethod = ModuleName & ".SendConnectionStatus"

            ' The push is paired with RoutinePop in Finally, so the routine stack stays balanced
            ' on both the normal and the exception path.
            ActionId = cMELRADEX.MELRADEX_RoutinePush(ThisMethod)

            SessionId = "" : SourceMachine = ""
            item = ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", SourceMachine, SourceId, SessionId) & Environment.NewLine & ConnectionStatus.ToString, True, True)

            ' Only two-way calls store the current OperationContext on the sending item under
            ' SourceId; for one-way calls any saved context is left as it was.
            If Not IsOneWay Then item.SaveOperationContext(OperationContext.Current, SourceId)
            ' Exit Sub inside Try still runs the Finally block, so the pop still happens.
            Exit Sub

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ActionId)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for a ping raised through m_ServiceSet; an empty TaskId is ignored before the lock
    ''' is taken.
    ''' </summary>
    Private Sub m_ServiceSet_PingCopyBlockTask(ServiceItem As ComServiceItem, TaskId As Guid)
        Dim BlockTask As CopyBlockTask = Nothing

        Try
            If TaskId = Guid.Empty Then Return
            SyncLock m_CopyBlockTasksLock
                If m_CopyBlockTasksForRemotes.TryGetValue(TaskId, BlockTask) Then
                    ' LogTaskId is switched to the job's display id and not restored, so later log
                    ' lines on this thread carry the job tag.
                    cMELRADEX.LogTaskId = BlockTask.JobState.JobDisplayId

                    BlockTask.LastActivityTime = DateTime.UtcNow
                    ' Both timestamps get the same UTC instant, so the task and its job show
                    ' identical last activity.
                    BlockTask.JobState.LastJobReference = BlockTask.LastActivityTime

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_ServiceSet_PingCopyBlockTask TaskId={0}, ComService={1}",
                                                             TaskId.ToString, ServiceItem.DisplayName), True, True)
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_ServiceSet_PingCopyBlockTask failed to find TaskId={0}, ComService={1}",
                                                             TaskId.ToString, ServiceItem.DisplayName), True, True)
                End If
            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides which service item a request goes through and returns whether that path is connected
    ''' now; ServiceForSending and DestServerName are returned ByRef, and Request.SourceId,
    ''' FileAction and ForwardedFileAction may be changed along the way.
    ''' </summary>
    Private Function IsServiceConnected(Request As FileTaskRequest, ParentSourceId As Guid, ParentSourceAgent As ComServiceItem,
                                         ByRef ServiceForSending As ComServiceItem, ForwardingRequest As Boolean, ByRef DestServerName As String) As Boolean
        Dim JobState As JobStateItem = Nothing
        Dim IsConnected As Boolean
        Dim DestAccessName As String = Request.ComServiceAccessName

        DestServerName = Request.ComServerNameUpper
        ' With the SourceServiceRequest flag the destination is the origin service instead; its
        ' name is upper-cased with the invariant culture to match ComServerNameUpper.
        If (Request.Flags And OpenConnection_Flags.SourceServiceRequest) <> 0 Then
            DestAccessName = Request.OriginServiceAccessName
            DestServerName = Request.OriginComServerName.ToUpperInvariant
        End If

        'Look to see if the ServiceItem is where this should go. If not, then look in the SourceServers
        ServiceForSending = DirectCast(Request.ServiceItem, ComServiceItem)
        If ServiceForSending IsNot Nothing Then
            ' With no SourceId any FileIO connection counts; with one, a callback for that source
            ' is needed, and failing that the first registered connection is accepted and SourceId
            ' is cleared.
            If Request.SourceId = Guid.Empty Then
                IsConnected = ServiceForSending.FileIOConnected
            Else
                IsConnected = ServiceForSending.FileIOAnyCallbackConnections(Request.SourceId)
                If Not IsConnected Then
                    'may have passed through a lost callback. First registered is ok.
                    IsConnected = ServiceForSending.FileIOConnected
                    If IsConnected Then Request.SourceId = Guid.Empty
                End If
            End If
            ' Returns early when connected, or when a specific SourceId is still required.
            ' Example: SourceId set, no callback for it and FileIOConnected False gives False with
            ' this item kept. Only a not-connected request with no SourceId goes on to the name
            ' lookup.
            If IsConnected OrElse Request.SourceId <> Guid.Empty Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Explicit connection to {0}, SourceId={1}, IsServiceConnected={2}",
                                                          ServiceForSending.ComServerName, Request.SourceId, IsConnected), True, True)
                Return IsConnected
            End If

            'could not find a connection. It is quite possible that this item was assigned for this service before a connection was made.
            ServiceForSending = Nothing
        End If

        ' From here the request is routed by computer name, so any callback id left from the first
        ' attempt is cleared.
        Request.SourceId = Guid.Empty
        ServiceForSending = m_ServiceSet.FindServiceByComputerName(DestServerName)
        If ServiceForSending Is Nothing OrElse ServiceForSending.FileIOAnyConnectionFullyOpen = False Then
            'Try pushing frame (may have a connection now)
            SyncLock JobStatesLock
                ' A missing job state is treated as unexpected and thrown to the caller rather
                ' than returning False.
                If Not m_JobStates.TryGetValue(Request.JobId, JobState) Then _
                    Throw New MELRADEXException(cMELRADEX, Desc:=String.Format("JobState not found for JobId={0}.", Request.JobId), eventCategory:=EventCategory.Unexpected_Exceptions)
            End SyncLock

            ' A found item whose connection is not fully open is kept unchanged and only retested
            ' below; a new route is chosen only when no item was found.
            If ServiceForSending Is Nothing OrElse JobState Is Nothing Then
                'Time to make the connection
                If ForwardingRequest OrElse ParentSourceAgent Is Nothing OrElse
                   ParentSourceAgent Is m_ServiceSet.LocalServiceItem OrElse
                   ServiceForSending Is m_ServiceSet.LocalServiceItem Then
                    ' Forwarded requests, or those with no parent agent or a local parent, go
                    ' direct: the item is found or created with the GUI flag and marked for direct
                    ' connect, and only a forwarded request starts connecting immediately.
                    ServiceForSending = m_ServiceSet.FindOrCreateServiceItem(DestServerName, DestAccessName, MFTEnums.AgentConfig_Flags.GUI)
                    ServiceForSending.AttemptDirectConnect = True
                    If ForwardingRequest Then ServiceForSending.FileIOConnectToService(Request.ex)

                Else
                    ' Otherwise the request goes back through the parent agent's callback,
                    ' identified by ParentSourceId.
                    ServiceForSending = ParentSourceAgent
                    Request.SourceId = ParentSourceId
                    ' When the parent is on another machine, the request becomes a ForwardRequest
                    ' with the original action kept in ForwardedFileAction. Example: destination
                    ' SRVB through parent SRVA. A request that is already a forward is not wrapped
                    ' twice.
                    If Not DestServerName.Equals(ServiceForSending.ComServerNameUpper, StringComparison.InvariantCultureIgnoreCase) AndAlso
                        Request.FileAction <> FileTaskRequest.ActionRequests.ForwardRequest Then

                        Request.ForwardedFileAction = Request.FileAction
                        Request.FileAction = FileTaskRequest.ActionRequests.ForwardRequest

                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing request to forward via Computer=" & ServiceForSending.ComServerName, True, True)

                    Else
                        cMELRADEX.cMELRADEXLog.InsertMsg("Using callback to job for destination: " & DestServerName, True, True)

                    End If
                End If
            End If
        End If

        ' Same connection test as above, applied to the finally chosen item and SourceId.
        If Request.SourceId = Guid.Empty Then
            IsConnected = ServiceForSending.FileIOConnected
        Else
            IsConnected = ServiceForSending.FileIOAnyCallbackConnections(Request.SourceId)
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using connection to {0}, SourceId={1}, IsServiceConnected={2}",
                                                 ServiceForSending.ComServerName, Request.SourceId, IsConnected), True, True)
        Return IsConnected
    End Function

    ''' <summary>
    ''' Builds the exception reported when sending to ServerName fails, adding a reason suffix
    ''' picked from the exception type and the timeout.
    ''' </summary>
    Private Function CreateDroppedConnectionException(ex As Exception, ServerName As String, AccessName As String,
                                                      Optional TimeoutSeconds As Integer = 0, Optional ViaCallback As Boolean = True,
                                                      Optional ForwardedThru As ComServiceItem = Nothing,
                                                      Optional SuffixMsg As String = "") As MELRADEXException
        Dim ConnectionDropped As Boolean

        Dim SendingMsg As String = ""
        Dim DestNode As String = ServerName
        ' The access name is appended in braces only when it differs from the server name ignoring
        ' case, e.g. SRVB{Alias}.
        If Not AccessName.Equals(ServerName, StringComparison.InvariantCultureIgnoreCase) Then DestNode &= "{" & AccessName & "}"
        If TypeOf ex Is EndpointNotFoundException OrElse
            TypeOf ex Is CommunicationObjectFaultedException Then
            SendingMsg = MELRADEX_Msg(MsgNbr.msg5777_ConnectionDropped)
            ConnectionDropped = True

        ElseIf TypeOf ex Is CommunicationObjectAbortedException Then
            SendingMsg = MELRADEX_Msg(MsgNbr.msg5793_SendAborted)
            ConnectionDropped = True

        ElseIf (TypeOf ex Is TimeoutException OrElse TimeoutSeconds > 0) Then
            'timedout
            ConnectionDropped = True
            ' Waits of 120 seconds or more are reported in whole minutes by integer division (150
            ' gives 2); 1 to 119 are reported in seconds; 0 gets the message without a number.
            If TimeoutSeconds >= 120 Then
                SendingMsg = String.Format(MELRADEX_Msg(MsgNbr.msg5778_WaitAndRetryLater), TimeoutSeconds \ 60)
            ElseIf TimeoutSeconds = 0 Then
                SendingMsg = MELRADEX_Msg(MsgNbr.msg5779_WaitLaterAgain)
            Else
                SendingMsg = String.Format(MELRADEX_Msg(MsgNbr.msg5780_WaitAndTryAgain), TimeoutSeconds)
            End If
        End If

        SendingMsg &= SuffixMsg
        If ViaCallback Then SendingMsg &= "Connection was via a callback. "
        If ForwardedThru IsNot Nothing Then SendingMsg &= String.Format("Messages are forwarded through '{0}'. ", ForwardedThru.DisplayName)

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            ' Only when logging is active is an alert-level exception built that carries the
            ' original exception and the full message.
            Dim LogException As New MELRADEXException(cMELRADEX, EventSeverity.Alert, EventCategory.Transmissions, String.Format(MELRADEX_Msg(MsgNbr.msg5794_SendFailedNoConnectedService), ServiceSet.LocalServiceItem.DisplayName, DestNode) & SendingMsg, 0, "", True, ex)
        End If

        ' An existing MELRADEXException is reused rather than wrapped, and the reason text is
        ' appended only if its message does not already contain it, so repeated calls do not
        ' duplicate it.
        If TypeOf ex Is MELRADEXException Then
            CreateDroppedConnectionException = DirectCast(ex, MELRADEXException)
            If Len(SendingMsg) > 0 AndAlso Not CreateDroppedConnectionException.Message.Contains(SendingMsg) Then _
                CreateDroppedConnectionException.AddMessage(SendingMsg)

        Else
            ' For dropped, aborted and timed-out connections the transport exception is not kept
            ' as the inner exception; for other errors it is.
            If ConnectionDropped Then
                ex = Nothing
            End If

            CreateDroppedConnectionException = New MELRADEXException(cMELRADEX, False, ex,
                                            Desc:=String.Format(MELRADEX_Msg(MsgNbr.msg5782_NotConnectedToLocalAgent), ServiceSet.LocalServiceItem.DisplayName, DestNode) & SendingMsg,
                                            eventSeverity:=EventSeverity.Alert,
                                            eventCategory:=EventCategory.Transmissions)
        End If
    End Function

    ''' <summary>
    ''' Removes a job's state, queues the job id for UNC path key release, and drops the job's
    ''' delayed copy progress entries, each under its own lock.
    ''' </summary>
    Friend Sub DropJobStateFromList(JobId As Guid)
        Dim LockTaskId As String
        Dim JobState As JobStateItem = Nothing

        SyncLock JobStatesLock
            If m_JobStates.TryGetValue(JobId, JobState) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    LockTaskId = cMELRADEX.LogTaskId
                    ' The message is written twice, first tagged with the job's display id and
                    ' then with the thread's original tag, so it appears in both.
                    cMELRADEX.LogTaskId = JobState.JobDisplayId
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Dropping JobState for JobId={0}", JobId), True, True)
                    cMELRADEX.LogTaskId = LockTaskId
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Dropping JobState for JobId={0}", JobId), True, True)
                End If
                m_JobStates.Remove(JobId)
            End If
        End SyncLock

        Dim ThreadTaskId As String
        Dim JobIds As StringBuilder

        SyncLock m_UNCPathJobKeysToRelease
            ' Add returns False for an id already queued, so a repeated drop is not logged again.
            If m_UNCPathJobKeysToRelease.Add(JobId) Then

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    ThreadTaskId = cMELRADEX.LogTaskId
                    JobIds = New StringBuilder(1024)
                    For Each LockJobId In m_UNCPathJobKeysToRelease
                        If JobIds.Length > 0 Then JobIds.Append(", ")
                        JobIds.Append(LockJobId.ToString)
                    Next
                    ' The queued-ids line is written under the job tag only when the job state was
                    ' found, then always under the thread's tag.
                    If JobState IsNot Nothing Then
                        cMELRADEX.LogTaskId = JobState.JobDisplayId
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_UNCPathJobKeysToRelease Added JobId={0}, JobIds: {1}", JobId, JobIds.ToString), True, True)
                    End If
                    cMELRADEX.LogTaskId = ThreadTaskId
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_UNCPathJobKeysToRelease Added JobId={0}, JobIds: {1}", JobId, JobIds.ToString), True, True)
                End If
            End If
        End SyncLock

        SyncLock m_DelayedCopyProgress
            ' Keys are matched by the job id's string prefix and copied to a list first, so
            ' removal does not change the collection being enumerated.
            Dim JobDirs = (From k In m_DelayedCopyProgress.Keys Where k.StartsWith(JobId.ToString)).ToList
            For Each DirKey In JobDirs
                m_DelayedCopyProgress.Remove(DirKey)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Service operation a remote calls to keep a copy block task alive; unlike the event handler
    ''' it does not skip an empty TaskId and always saves the caller's context.
    ''' </summary>
    Public Sub PingCopyBlockTask(TaskId As Guid) Implements IFileIOService.PingCopyBlockTask
        Dim SessionId As String
        Dim SourceMachine As String
        Dim SourceId As Guid
        Dim item As ComServiceItem

        Dim BlockTask As CopyBlockTask
        Try
            SessionId = ""
            SourceMachine = ""
            item = ExtractHeaderValues(SourceId, SessionId, SourceMachine)

            BlockTask = Nothing
            SyncLock m_CopyBlockTasksLock
                If m_CopyBlockTasksForRemotes.TryGetValue(TaskId, BlockTask) Then
                    cMELRADEX.LogTaskId = BlockTask.JobState.JobDisplayId

                    BlockTask.LastActivityTime = DateTime.UtcNow
                    BlockTask.JobState.LastJobReference = BlockTask.LastActivityTime

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PingCopyBlockTask SourceMachine={0}, SourceId={1}, SessionId={2}, TaskId={3}",
                                                             SourceMachine, SourceId, SessionId, TaskId), True, True)
                Else
                    ' When no task is found the log tag goes back to the service's own id instead
                    ' of staying on a previous job's.
                    cMELRADEX.LogTaskId = m_ServiceLogTaskId
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PingCopyBlockTask failed to find TaskId={0}", TaskId.ToString), True, True)
                End If
            End SyncLock

            ' The caller's OperationContext is saved against SourceId whether or not the task was
            ' found.
            item.SaveOperationContext(OperationContext.Current, SourceId)

        Catch ex As Exception
            ' The service tag is restored before reporting, so a failure is not logged under a
            ' job's id.
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            MELRADEX_AssertNotify(ex)
        End Try
    End Sub

#End Region

#Region "Disposables"

#End Region

End Class
