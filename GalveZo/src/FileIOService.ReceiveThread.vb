' Runs the service's receive side for file task requests. A worker thread waits on a signal,
' dequeues each request and refreshes its job state under JobStatesLock. It then routes the
' request: a cancel stops the job's tasks, block fetch/delete requests go to a CopyBlockTask keyed
' by origin file task id, requests addressed to a destination task go to an existing FileTask in
' m_FileTaskPool, and everything else connects its paths and starts a new FileTask. Incoming
' service calls stamp order and time, touch the job's LastJobReference and hand the request to
' m_ServiceSet. Before each dequeue, UNC connections left with no job keys are disconnected.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports ZendaTec


Partial Public Class FileIOService
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.IFileIOService, IUdpFileIOService

    ''' <summary>
    ''' Keyed by PathKey and locked on itself; each connection tracks the JobKeys and ThreadIds
    ''' using it, and ReleaseOldJobConnections removes and disconnects entries whose JobKeys become
    ''' empty.
    ''' </summary>
    Dim m_UNCPathConnections As Dictionary(Of String, UNCPathConnection)
    ''' <summary>
    ''' Job ids whose UNC connections may be released; the set is its own lock and is drained by
    ''' ReleaseOldJobConnections at the start of every receive loop pass.
    ''' </summary>
    Dim m_UNCPathJobKeysToRelease As HashSet(Of Guid)
    ' TEMP TO SYNCHRONIZE GETBLOCK
    ''' <summary>
    ''' Copied into the log settings for each request processed.
    ''' </summary>
    Friend Shared BufferedLinesMax As Integer

#Region "Receive File Request Thread"

    ''' <summary>
    ''' Pull request from the queue based on WhenToProcess
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReceiveRequestThread()
        ' Token from RoutinePush, handed back to RoutinePop in the outer Finally.
        Dim intRP As Integer
        Dim oJobState As JobStateItem = Nothing

        ' Named only when unnamed, because a thread's Name can be assigned just once.
        If Len(System.Threading.Thread.CurrentThread.Name) = 0 _
            Then System.Threading.Thread.CurrentThread.Name = "FileIOReceiveRequest"

        ' The outer Finally pops the routine and calls ThreadRelease whether the loop exits on
        ' termination or on an exception escaping the inner handler.
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            intRP = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReceiveRequestThread", -2)
            Dim oRequest As ZendaTec.FileTaskRequest
            ' Each pass has its own Try, so a failing request is reported and the loop keeps
            ' running.
            Do
                Try
                    ' Restores the service's log task id, since the previous pass switched it to
                    ' the job's display id.
                    cMELRADEX.LogTaskId = m_ServiceLogTaskId
                    cMELRADEX.cMELRADEXLog.FlushBufferedLines()
                    m_ReceviedRequestAvailable.WaitOne()
                    ' Termination is only seen after the wait returns, so the event must also be
                    ' set to let the thread exit.
                    If (cMELRADEX.MELRADEX_TerminateProgram) Then Exit Do
                    ReleaseOldJobConnections()
                    oRequest = Nothing
                    ' Dequeue and Reset share the queue lock with producers; resetting the event
                    ' only when no request came back keeps it signalled while items remain, so the
                    ' loop drains the queue before blocking again.
                    SyncLock m_ReceivedRequestQueue
                        oRequest = m_ReceivedRequestQueue.Dequeue
                        If (oRequest Is Nothing) Then
                            m_ReceviedRequestAvailable.Reset()
                        Else
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_ReceivedRequestQueue dequeued RequestId={0}, WhenToProcess={1}, RequestOrder={2:n0}",
                                                   oRequest.RequestId, oRequest.WhenToProcess, oRequest.RequestOrder), True, True)
                        End If
                    End SyncLock
                    ' An empty pass goes back to WaitOne on the now reset event.
                    If (oRequest Is Nothing) Then
                        Continue Do
                    End If
                    ' Decided under the job lock but acted on after it, so the throttle call is
                    ' not made while JobStatesLock is held.
                    Dim blnJobSpeedChanged As Boolean = False
                    SyncLock JobStatesLock
                        ' Requests for unknown jobs are logged and dropped with no reply; Continue
                        ' Do inside SyncLock still releases the lock.
                        If Not m_JobStates.TryGetValue(oRequest.JobId, oJobState) Then
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("JobState not found.  Request ignored. " & Environment.NewLine _
                                               & oRequest.ToString, True, True)
                                cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                            End If
                            Continue Do
                        End If
                        With oJobState
                            .JobDisplayId = oRequest.JobDisplayId
                            .MaxDataBlocksize = oRequest.MaxDataBlocksize
                            ' Zero means no limit was sent and becomes 100; for example a request
                            ' with 0 is stored as 100 and later passed to the throttle as 1.0, and
                            ' if the job already had 100 and the same PeakBandwidth no speed
                            ' change is flagged.
                            If (oRequest.MaxNetLoad = 0) Then oRequest.MaxNetLoad = 100
                            If (.MaxNetLoad <> oRequest.MaxNetLoad) OrElse .PeakBandwidth <> oRequest.PeakBandwidth Then
                                blnJobSpeedChanged = True
                                .MaxNetLoad = oRequest.MaxNetLoad
                                .PeakBandwidth = oRequest.PeakBandwidth
                            End If
                            ' Same timestamp that FileIOResponseViaService sets when a request
                            ' arrives.
                            .LastJobReference = Date.UtcNow
                        End With
                        ' Later handlers reach the job's settings through the request.
                        oRequest.JobState = oJobState
                    End SyncLock

                    ' Log lines for the rest of this pass are attributed to the request's job.
                    cMELRADEX.LogTaskId = oRequest.JobDisplayId
                    cMELRADEX.cMELRADEXLog.BufferedLinesMax = GalveZo.FileIOService.BufferedLinesMax

                    ' Cancel is tested before the speed save, so a cancel that also changes speed
                    ' updates the job state but never calls SaveJobInfo.
                    If oRequest.FileAction = FileTaskRequest.ActionRequests.CancelIntegrator Then
                        CancelJobTasks(oRequest.JobId)
                        Continue Do
                    ElseIf blnJobSpeedChanged Then
                        ' MaxNetLoad is a percentage converted to a fraction, e.g. 75 becomes
                        ' 0.75.
                        MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(oRequest.JobId, oRequest.JobDisplayId, CDbl(oJobState.PeakBandwidth),
                                               oJobState.MaxNetLoad / 100, cMELRADEX)
                    End If

                    ' TEMP TO SYNCHRONIZE GETBLOCK
                    If oRequest.FileAction = FileTaskRequest.ActionRequests.DeleteDestinationBlocks _
                        OrElse oRequest.FileAction = FileTaskRequest.ActionRequests.GetNextFileBlock Then
                        ' Block fetch and delete requests never reach a FileTask; they are queued
                        ' on the CopyBlockTask registered for the request's origin file task.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Received Request: m_ReceivedRequestQueue=" _
                                                   & String.Format("{0:n0}", m_ReceivedRequestQueue.Count) _
                                                   & Environment.NewLine & oRequest.ToString, True, True)
                        End If
                        SyncLock m_CopyBlockTasksLock
                            Dim oCBTask As CopyBlockTask = Nothing
                            ' Without a registered CopyBlockTask, the request's buffers are
                            ' released and an error copy is returned instead.
                            If Not m_CopyBlockTasksForRemotes.TryGetValue(oRequest.OriginFileTaskId, oCBTask) Then
                                ServiceSet.ReleaseBuffers(oRequest)
                                ' ERROR BLOCK TYPE ERROR RETURN
                                Dim oRet As FileTaskRequest = oRequest.Clone(False, True, False)
                                ' The reply keeps the original RequestId so the sender can match
                                ' it.
                                oRet.RequestId = oRequest.RequestId

                                ' One exception instance is attached to every failed path.
                                Dim ex As New DorleTra.MELRADEXException(cMELRADEX, True, Nothing, 0, MELRADEX_Msg(5792), DorleTra.MELRADEXCommon.EventSeverity.Critical, DorleTra.MELRADEXCommon.EventCategory.Errors, "")
                                ' Null paths are skipped and only paths marked ErrorFailure become
                                ' Failed with the exception; other results are left as they are.
                                For Each oPath In oRet.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                                    If oPath.ActionResult = ActionPath.ActionResults.ErrorFailure Then
                                        oPath.ActionResult = ActionPath.ActionResults.Failed
                                        oPath.ResultEx = ex
                                    End If
                                Next
                                ' Buffers were already released above, so the error reply carries
                                ' none.
                                oRet.Buffer = Nothing
                                oRet.FileBuffers = Nothing
                                oRet.FileAction = FileTaskRequest.ActionRequests.RequestError
                                ' The error reply's destination is set to the origin task id.
                                oRet.DestinationFileTaskId = oRet.OriginFileTaskId
                                ' Called while m_CopyBlockTasksLock is still held.
                                FileTaskRequestComplete(oRet)

                            Else
                                ' Queued while the lock is held, so the task cannot be removed
                                ' from the dictionary by AddCopyBlockTask or
                                ' CreateAnyNeededCopyBlockTask callers in between.
                                oCBTask.EnqueueBuffer(oRequest, False)
                            End If
                        End SyncLock
                        Continue Do
                    End If

                    ' A destination task id marks a request for an existing FileTask;
                    ' ConnectToNewPaths is excluded and falls through to path connection and a new
                    ' FileTask.
                    If (oRequest.DestinationFileTaskId <> Guid.Empty) _
                        AndAlso oRequest.FileAction <> FileTaskRequest.ActionRequests.ConnectToNewPaths Then

                        ' Received destination file task request
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg("Received DestTask Request: " & oRequest.ToString, True, True)

                        Dim oTask As FileTask = Nothing
                        ' Looked up under FileCopyProgressLock, the lock FileTaskDisposed and pool
                        ' additions use; the task itself is used after the lock is released.
                        SyncLock FileCopyProgressLock
                            m_FileTaskPool.TryGetValue(oRequest.DestinationFileTaskId, oTask)
                        End SyncLock
                        ' A missing task or an unexpected parent sets ex and drops to the error
                        ' return below.
                        If oTask Is Nothing Then
                            oRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, "Unable to locate destination FileTask",
                                                    DorleTra.MELRADEXCommon.EventSeverity.ErrorSevere, DorleTra.MELRADEXCommon.EventCategory.UnexpectedFailure, "")
                        ElseIf oRequest.ParentRequestId <> oTask.CurrentFileTaskRequest.ParentRequestId _
                            AndAlso oRequest.ParentRequestId <> oTask.CurrentFileTaskRequest.RequestId Then
                            ' Accepted when the request's ParentRequestId equals either the
                            ' current request's ParentRequestId or its RequestId.
                            oRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, "Destination FileTask not processing expected request.",
                                                    DorleTra.MELRADEXCommon.EventSeverity.ErrorSevere, DorleTra.MELRADEXCommon.EventCategory.UnexpectedFailure, "")
                        Else

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg("Processing request on destination FileTask", True, True)

                            ' Pause and resume go to the writer, error returns to
                            ' CopyBlockErrorReturned, resends to ResendFileBlock; any other action
                            ' is queued on the task.
                            If oRequest.FileAction = FileTaskRequest.ActionRequests.PauseWriter OrElse oRequest.FileAction = FileTaskRequest.ActionRequests.ResumeWriter Then
                                oTask.PauseOrResumeDestWriter(oRequest, False)
                            ElseIf oRequest.FileAction = FileTaskRequest.ActionRequests.RequestError Then
                                ' Assume its a read block error.
                                oTask.CopyBlockErrorReturned(oRequest)
                            ElseIf oRequest.FileAction = FileTaskRequest.ActionRequests.ReqeustResend Then
                                ' The mirror flag comes from a bit test of BlockType against
                                ' MirrorBufferInternal; the server name is upper-cased
                                ' invariantly.
                                oTask.ResendFileBlock(oRequest.Buffer.SequenceNumber, oRequest.ComServerNameUpper.ToUpperInvariant, (oRequest.Buffer.BlockType And FileBuffer.FileBufferTypes.MirrorBufferInternal) <> 0)
                            Else
                                oTask.EnqueInterTaskRequest(oRequest)
                            End If
                            ' A dispatched request skips the error return.
                            Continue Do
                        End If
                        ' prevent recursive request looping
                        If oRequest.ex IsNot Nothing Then
                            ' The failed request is wrapped and handed to the return queue rather
                            ' than reprocessed here.
                            Dim oRet As New RequestToReturn
                            oRet.Request = oRequest
                            QueueRequestForReturn(oRet)
                        End If
                        Continue Do
                    End If

                    ' Every request that gets this far connects its paths before any
                    ' action-specific connection below.
                    ConnectToPaths(oRequest)

                    If oRequest.FileAction = FileTaskRequest.ActionRequests.FindVolumes Then
                        Dim oFindData As ZendaTec.MELRADEXFindData = oRequest.FindData
                        ' Credentials are used only when a user name is given, no FTP properties
                        ' are set and the search path has a non-empty root.
                        If (Not String.IsNullOrEmpty(oFindData.PathUserName)) AndAlso (oFindData.FtpProperties Is Nothing) AndAlso (Not String.IsNullOrEmpty(oFindData.SearchPath.RootPath(False))) Then
                            ' On failure the find data is marked SyncVerifyPathDisconnected and
                            ' the request is returned without starting a FileTask.
                            oRequest.ex = ConnectToPath(oFindData.PathUserName, oFindData.PathPassword, oFindData.SearchPath.RootPath(False), oRequest.JobId)
                            If oRequest.ex IsNot Nothing Then
                                oFindData.ErrorCode = ZendaTec.MELRADEXFindData.ErrorCodes.SyncVerifyPathDisconnected
                                Dim oRet As New RequestToReturn
                                oRet.Request = oRequest
                                QueueRequestForReturn(oRet)
                                Continue Do
                            End If
                        End If
                    ElseIf oRequest.FileAction = FileTaskRequest.ActionRequests.GetKeyValue _
                        AndAlso (Not String.IsNullOrEmpty(oRequest.VolumeInfo.AgentReg1)) Then
                        ' For GetKeyValue, AgentReg1 and AgentReg2 go into the same argument
                        ' positions as the user name and password above, against VolumeInfo.Path.
                        oRequest.ex = ConnectToPath(oRequest.VolumeInfo.AgentReg1, oRequest.VolumeInfo.AgentReg2, oRequest.VolumeInfo.Path, oRequest.JobId)
                        If oRequest.ex IsNot Nothing Then
                            oRequest.VolumeInfo.ErrorCode = ZendaTec.MELRADEXFindData.ErrorCodes.SyncVerifyPathDisconnected
                            Dim oRet As New RequestToReturn
                            oRet.Request = oRequest
                            QueueRequestForReturn(oRet)
                            Continue Do
                        End If
                    End If

                    ' All remaining requests get a new FileTask built from the job state and added
                    ' to the pool under FileCopyProgressLock.
                    Dim oTasks As FileTask
                    SyncLock FileCopyProgressLock
                        oTasks = New FileTask(oJobState)
                        Me.m_FileTaskPool.Add(oTasks.TaskId, oTasks)
                        If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New FileTaskPool item. JobDisplayId={0}, m_FileTaskPool.Count={1:n0}",
                                                   oRequest.JobDisplayId, Me.m_FileTaskPool.Count), True, True)
                        End If
                    End SyncLock

                    ' Started after the pool add, so the task is already registered when its
                    ' thread runs and when FileTaskDisposed looks it up.
                    oTasks.StartFileTaskThread(oRequest)
                Catch ex As Exception
                    ' Reports the per-request error and continues with the next pass.
                    MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                End Try
            Loop
            ' Reached only through Exit Do on termination.
            Return
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Return
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRP)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Works in three phases to keep locks short: snapshot and clear the pending job ids, strip
    ''' those ids from every connection's JobKeys while collecting connections left empty, then
    ''' remove each collected connection and disconnect it outside the dictionary lock.
    ''' </summary>
    Private Sub ReleaseOldJobConnections()
        Dim oJobIdsToRelease As HashSet(Of Guid) = Nothing
        SyncLock m_UNCPathJobKeysToRelease
            If m_UNCPathJobKeysToRelease.Count > 0 Then
                ' A copy is taken so the shared set can be cleared and refilled by others while
                ' this pass runs.
                oJobIdsToRelease = New HashSet(Of Guid)(m_UNCPathJobKeysToRelease)
                m_UNCPathJobKeysToRelease.Clear()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim sb As New System.Text.StringBuilder(1024)
                    For Each ji In oJobIdsToRelease
                        If sb.Length > 0 Then sb.Append(", ")
                        sb.Append(ji.ToString)
                    Next
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_UNCPathJobKeysToRelease releasing JobIds: {0}", sb.ToString), True, True)
                End If
            End If
        End SyncLock
        If oJobIdsToRelease Is Nothing Then Return
        Dim oConnectionItems As New List(Of UNCPathConnection)
        SyncLock m_UNCPathConnections
            For Each pc In m_UNCPathConnections.Values
                For Each ji In oJobIdsToRelease
                    ' Remove returns True only when the id was present, so connections not used by
                    ' a job are untouched and not logged.
                    If pc.JobKeys.Remove(ji) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UNC Connection={0}, removed JobId={1}, JobKeys={2:n0}, ThreadIds={3:n0}",
                                                      pc.PathKey, ji, pc.JobKeys.Count, pc.ThreadIds.Count), True, True)
                        End If
                    End If
                Next
                ' Only an empty JobKeys makes a connection eligible; ThreadIds are logged but not
                ' checked. For example JobKeys {A, B} with A released leaves one key, so the
                ' connection is logged as not released.
                If pc.JobKeys.Count = 0 Then
                    oConnectionItems.Add(pc)
                ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim JobIdList As New System.Text.StringBuilder(1024)
                    For Each ji In pc.JobKeys
                        If JobIdList.Length > 0 Then JobIdList.Append(", ")
                        JobIdList.Append(ji.ToString)
                    Next
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UNC Connection={0} not released, JobKeys={1:n0}, ThreadIds={2:n0}, Active JobIds={3}",
                                              pc.PathKey, pc.JobKeys.Count, pc.ThreadIds.Count, JobIdList), True, True)
                End If
            Next
        End SyncLock
        ' The dictionary lock is taken again per connection; a key no longer present is skipped,
        ' so this loop never disconnects the same path twice.
        For Each c In oConnectionItems
            SyncLock m_UNCPathConnections
                If m_UNCPathConnections.Remove(c.PathKey) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UNC Connection={0} removed from m_UNCPathConnections",
                                                  c.PathKey), True, True)
                    End If
                Else
                    Continue For
                End If
            End SyncLock
            Dim oSrvInfo As New MELRADEXServerInfo
            ' Disconnect runs outside the lock on a new MELRADEXServerInfo.
            oSrvInfo.Disconnect(c.PathKey)
        Next
    End Sub
#End Region


    ' TEMP TO SYNCHRONIZE GETBLOCK
    Friend Sub AddCopyBlockTask(ByVal CopyTask As CopyBlockTask)
        Dim intRP As Integer
        Try
            ' Any exception, including from Add, is attached and rethrown to the caller rather
            ' than only reported.
            intRP = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddCopyBlockTask", -2)
            SyncLock m_CopyBlockTasksLock
                m_CopyBlockTasksForRemotes.Add(CopyTask.OriginFileTaskId, CopyTask)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created new CopyBlockTask for FileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}",
                                            CopyTask.OriginFileTaskId, m_CopyBlockTasksForRemotes.Count), True, True)
            End SyncLock

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRP)
        End Try
    End Sub

    ' TEMP TO SYNCHRONIZE GETBLOCK
    Friend Function GetCopyBlockTask(ByVal OriginTaskId As Guid) As CopyBlockTask
        Dim intRP As Integer
        ' Stays Nothing when no task is registered for the id, which callers must handle.
        Dim oCopyTask As CopyBlockTask = Nothing
        Try
            intRP = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetCopyBlockTask", -2)
            SyncLock m_CopyBlockTasksLock
                Dim oCTask As CopyBlockTask = Nothing
                If m_CopyBlockTasksForRemotes.TryGetValue(OriginTaskId, oCTask) Then
                    oCopyTask = oCTask


                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Returning CopyBlockTask for {0}",
                                            OriginTaskId), True, True)
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CopyBlockTask for {0} not found",
                                            OriginTaskId), True, True)
                End If
            End SyncLock
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRP)
        End Try
        Return oCopyTask
    End Function

    Friend Sub CreateAnyNeededCopyBlockTask(ByVal Request As ZendaTec.FileTaskRequest, ByVal JobState As JobStateItem)
        Dim oCopyTask As CopyBlockTask
        ' TEMP TO SYNCHRONIZE GETBLOCK
        SyncLock m_CopyBlockTasksLock
            ' Check and add happen under one lock, so concurrent callers create at most one
            ' CopyBlockTask per origin id; FileTaskRequestComplete is its completion callback, the
            ' same method the receive loop uses for error replies.
            If Not m_CopyBlockTasksForRemotes.ContainsKey(Request.OriginFileTaskId) Then
                oCopyTask = New CopyBlockTask(Request.OriginFileTaskId, Request.JobDisplayId, AddressOf FileTaskRequestComplete, Nothing, Request.JobId, JobState)
                m_CopyBlockTasksForRemotes.Add(Request.OriginFileTaskId, oCopyTask)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateAnyNeededCopyBlockTask created new CopyBlockTask for OriginFileTaskId={0}, m_CopyBlockTasksForRemotes.Count={1:n0}",
                                            Request.OriginFileTaskId, m_CopyBlockTasksForRemotes.Count), True, True)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callback to remove job from the active job list
    ''' </summary>
    ''' <param name="TaskId"></param>
    ''' <remarks></remarks>
    Public Sub FileTaskDisposed(ByVal TaskId As Guid)

        Try
            SyncLock FileCopyProgressLock

                Dim oItem As FileTask = Nothing
                ' An unknown TaskId is ignored, so a repeated disposal does nothing.
                If m_FileTaskPool.TryGetValue(TaskId, oItem) Then
                    m_FileTaskPool.Remove(TaskId)
                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Released FileTaskPool item. m_FileTaskPool.Count={0:n0}",
                                               m_FileTaskPool.Count), True, True)
                    End If
                End If

            End SyncLock

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Function FileIOResponseViaServiceWithReply(ByVal Request As ZendaTec.FileTaskRequest) As ZendaTec.FileTaskRequestReply Implements ZendaTec.IFileIOService.FileIOResponseViaServiceWithReply
        Dim oReply As ZendaTec.FileTaskRequestReply = Nothing
        ' IsOneWay False makes the shared handler save the current OperationContext.
        FileIOResponseViaService(Request, False)
        Return oReply
    End Function

    Public Sub FileIOResponseViaService(ByVal Request As ZendaTec.FileTaskRequest) Implements ZendaTec.IFileIOService.FileIOResponseViaService
        FileIOResponseViaService(Request, True)
    End Sub

    Private Sub FileIOResponseViaService(ByVal Request As ZendaTec.FileTaskRequest, ByVal IsOneWay As Boolean)
        Try
            Dim strSourceMachine As String
            Dim strSessionId As String
            Dim oServiceItem As MELRADEXComServiceSetLib.ComServiceItem
            ' A zero RequestOrder means unstamped; Interlocked.Increment on the shared counter
            ' gives each request a unique rising order across threads, and WhenToProcess is set
            ' only on this first stamp so a resubmitted request keeps both values.
            If Request.RequestOrder = 0 Then
                Request.RequestOrder = System.Threading.Interlocked.Increment(ZendaTec.FileTaskRequest.s_RequestOrder)
                Request.WhenToProcess = Date.UtcNow
            End If
            cMELRADEX.LogTaskId = Request.JobDisplayId
            strSourceMachine = ""
            strSessionId = ""
            ' Both strings are preset to empty before ExtractHeaderValues, which returns the
            ' service item used for two-way calls.
            oServiceItem = ExtractHeaderValues(Request.SourceId, strSessionId, strSourceMachine)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}, RequestId={3}",
                                       strSourceMachine, Request.SourceId, strSessionId, Request.RequestId), True, True)
            End If
            If Not IsOneWay Then
                ' Two-way calls store the current OperationContext on the service item under the
                ' request's SourceId.
                oServiceItem.SaveOperationContext(OperationContext.Current, Request.SourceId, 0)
            End If
            ' Unknown job ids are not rejected here; the receive loop drops them later.
            SyncLock JobStatesLock
                Dim oJobState As JobStateItem = Nothing
                If m_JobStates.TryGetValue(Request.JobId, oJobState) Then
                    oJobState.LastJobReference = Date.UtcNow
                End If
            End SyncLock
            ' The request goes to the service set, not straight onto m_ReceivedRequestQueue.
            m_ServiceSet.EnqueueFileIOResponse(Request)
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' At most every 30 seconds, forces a collection when managed memory exceeds a threshold that
    ''' starts at 52428800 bytes and afterwards becomes the post-collection size plus that amount;
    ''' e.g. 80 MiB before and 30 MiB after gives a next threshold of 80 MiB.
    ''' </summary>
    Private Function GarbageCollect() As Boolean
        ' Static locals keep the schedule and threshold across calls; starting at now means the
        ' first real check happens on a later call.
        Static dtmNextCheck As Date = Date.UtcNow
        Static lngNextCollect As Long = 52428800
        Dim blnCollected As Boolean
        blnCollected = False
        If Date.UtcNow > dtmNextCheck Then
            Dim lngBefore As Long = GC.GetTotalMemory(False)
            If lngBefore > lngNextCollect Then
                GC.Collect()
                blnCollected = True
                ' Passing True lets GetTotalMemory wait for collection to settle, so the new
                ' threshold uses the reduced size.
                Dim lngAfter As Long = GC.GetTotalMemory(True)
                lngNextCollect = lngAfter + 52428800
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("---- Garbage collected {0:n0}K, Total Managed Memory= {1:n0}K",
                                           (lngBefore - lngAfter) \ 1024, lngAfter \ 1024), True, True)
                End If
            End If
            ' The next check is scheduled whether or not a collection ran.
            dtmNextCheck = Date.UtcNow.AddSeconds(30)
        End If
        Return blnCollected
    End Function

    Public Function SendConnectionStatusWithReply(ByVal ConnectionStatus As ZendaTec.ConnectionStatus) As ZendaTec.ConnectionStatus Implements ZendaTec.IFileIOService.SendConnectionStatusWithReply
        Dim oStatus As ZendaTec.ConnectionStatus = Nothing
        ' IsOneWay False selects the two-way path of the shared handler.
        SendConnectionStatus(ConnectionStatus, False)
        Return oStatus
    End Function

    Public Sub SendConnectionStatus(ByVal ConnectionStatus As ZendaTec.ConnectionStatus) Implements ZendaTec.IFileIOService.SendConnectionStatus
        SendConnectionStatus(ConnectionStatus, True)
    End Sub

End Class
