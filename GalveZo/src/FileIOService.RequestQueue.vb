#Region "Imports"
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports DorleTra
Imports MELRADEXBrowseLib
Imports ValriRiaLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports FenraLia
Imports RalveTec
Imports MELRADEXThrottleLib
#End Region

Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IFileIOService
    Implements IUdpFileIOService

#Region "JobState data"

#End Region

#Region "m_FileIOTimer"
    Private WithEvents m_FileIOTimer As System.Timers.Timer

    Private Sub m_FileIOTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        SyncLock JobStatesLock
            m_FileIOTimer.Enabled = False

            'Ensure the interval has not been changed to desired value
            If m_FileIOTimer.Interval <> 30000 Then
                m_FileIOTimer.Interval = 30000
            End If
        End SyncLock

        Dim id As Integer = 0
        If MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then
            Try
                MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_ServiceLogTaskId 'This is the Windows Service task

                id = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_FileIOTimer_Elapsed", -2)
                Dim dtNow As DateTime = DateTime.UtcNow
                dtNow.AddSeconds(-60) 'one minute ago
                Dim JobState As JobStateItem

                Do
                    JobState = Nothing
                    dtNow = DateTime.UtcNow
                    Dim dtOldestToKeep As Date = dtNow.AddMinutes(-5)

                    'Ensure all active job references are updated one final time
                    SyncLock FileCopyProgressLock
                        For Each FileTask As FileTask In m_FileTaskPool.Values
                            If FileTask.CurrentFileTaskRequest IsNot Nothing AndAlso
                                 FileTask.CurrentFileTaskRequest.IsCopyAction AndAlso
                                 FileTask.CurrentFileTaskRequest.FileAction <> FileTaskRequest.ActionRequests.SQLBACKUPEMPTYMEDIASET Then
                                FileTask.JobState.LastJobReference = DateTime.UtcNow
                            End If
                        Next
                    End SyncLock

                    SyncLock JobStatesLock
                        For Each JobStateItem As JobStateItem In m_JobStates.Values
                            If ServiceBus.cServiceBus.LastWakeTime > JobStateItem.LastJobReference Then
                                'This is a wake situation. Set Last Job Reference to the last wake time
                                JobStateItem.LastJobReference = ServiceBus.cServiceBus.LastWakeTime
                            End If
                            If JobStateItem.LastJobReference < dtOldestToKeep Then
                                'Terminate this job inactivity
                                JobState = JobStateItem
                                DropJobStateFromList(JobStateItem.JobId)
                                MELRADEXMsgManager4.cMELRADEX.LogTaskId = JobStateItem.JobDisplayId
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Inactive job to be terminated. JobDisplayId={0}, JobId={1}, " &
                                                                                               "LastJobReference.ToLocalTime={2}",
                                                                                               JobStateItem.JobDisplayId,
                                                                                               JobStateItem.JobId,
                                                                                               JobStateItem.LastJobReference.ToLocalTime),
                                                                      True, True)
                                MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_ServiceLogTaskId
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Inactive job to be terminated. JobDisplayId={0}, JobId={1}, " &
                                                                                               "LastJobReference.ToLocalTime={2}",
                                                                                               JobStateItem.JobDisplayId,
                                                                                               JobStateItem.JobId,
                                                                                               JobStateItem.LastJobReference.ToLocalTime),
                                                                              True, True)
                                Exit For
                            End If
                        Next
                    End SyncLock
                    'Had to pull this outside the SyncLock as the dispose
                    'may call events that recursively require the SyncLock
                    'and this causes deadlocks
                    If JobState IsNot Nothing Then
                        Try
                            JobState.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                Loop Until JobState Is Nothing

                SyncLock m_CopyBlockTasksLock
                    For Each CopyBlockTask As CopyBlockTask In m_CopyBlockTasksForRemotes.Values
                        CopyBlockTask.InactivityCheck()
                    Next
                    MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_ServiceLogTaskId
                End SyncLock

                'Cleanup unused threads
                ThreadPoolItem.ReleaseIdleThreads()

            Catch ex As Exception
                ' NOTE: Do NOT use MELRADEXComAssertNotify, as it requires us to 
                '       create a config file for the service to read.
                MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Finally
                GarbageCollect()

                SyncLock JobStatesLock
                    m_FileIOTimer.Enabled = True
                End SyncLock

                MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_ServiceLogTaskId 'This is the Windows Service task
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(id)
                MELRADEXMsgManager4.cMELRADEX.ThreadRelease()
            End Try
        End If
    End Sub

#End Region 'm_FileIOTimer

#Region "Terminate"

    Friend Sub TerminateFileTasksForJob(ByVal JobState As JobStateItem)

        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
                                                         "TerminateFileTasksForJob JobDisplayId={0}, JobId={1}",
                                                         JobState.JobDisplayId,
                                                         JobState.JobId),
                                                  True, True)
        End If

        Dim listFileTaskGuids As List(Of Guid) = New List(Of Guid)

        ' May be multiple files per job
        Do
            Dim FileTask As FileTask = Nothing
            SyncLock FileCopyProgressLock
                For Each aFileTask As FileTask In m_FileTaskPool.Values
                    If aFileTask.JobState Is JobState AndAlso
                       Not listFileTaskGuids.Contains(aFileTask.TaskId) Then
                        FileTask = aFileTask
                        listFileTaskGuids.Add(aFileTask.TaskId)
                        Exit For
                    End If
                Next
            End SyncLock
            If FileTask Is Nothing Then
                Exit Do
            End If
            If FileTask IsNot Nothing Then FileTask.CancelActions()
        Loop
    End Sub

#End Region 'Terminate

#Region "QueueReceivedRequest"
    ''' <summary>
    ''' Requests get queued one after another.
    ''' Just before task begins running the last time IsDisposed for taskstate is checked. If disposed, bail out.
    ''' Need to take into account Session timeout (times out independent of this app probably). Very rare to have this.
    ''' Following will receive JobId
    '''  FileIORequestFile,    (synchronous)
    '''  FileIOCreateDirectory,
    '''  FileIOCopyFile,       (asynchronous)
    '''  FileIOMoveFile,
    '''  FileIODeleteFile,
    '''  FileIOSetFileInfo
    ''' 
    ''' Following Close the Session
    '''  FileIOJobCancel,      (terminate all file tasks under this job and close the task queue)
    '''  FileIOJobComplete     (close the session. If any error occurred, delete the session as well)
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <remarks></remarks>
    Public Sub QueueReceivedRequest(ByVal Request As FileTaskRequest) _
              Implements IFileIOService.QueueReceivedRequest, IUdpFileIOService.QueueReceivedRequest

        With Request
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = .JobDisplayId

            'Create an empty ActionPaths array if not set.
            If .ActionPaths Is Nothing Then .ActionPaths = {}

            If .exData IsNot Nothing Then
                .ex = .exData.CreateMELRADEXException(MELRADEXMsgManager4.cMELRADEX)
                .exData = Nothing
            End If

            Dim LocalMachineName As String = MachineName.LocalMachine.ComputerNameUpper

            ' Convert any version and network logon info
            ' This must be done before we attempt to get a new JobState
            If .ActionPaths.Length > 0 Then
                Dim MaxIdxPath As Integer = -1
                Dim DoCheckUnmappedPaths As Boolean = False
                Dim AnyServiceItem As ComServiceItem
                For idxActionPath As Integer = 0 To UBound(.ActionPaths)
                    If .ActionPaths(idxActionPath) IsNot Nothing Then
                        With .ActionPaths(idxActionPath)
                            If .AgentVersion Then
                                If .ComServerNameUpper <> LocalMachineName Then
                                    'Set a primed ComServiceItem. This prevents contacting the server for encryption keys
                                    AnyServiceItem = ServiceSet.FindOrCreateServiceItem(.ComServerNameUpper,
                                                                                        .ComServiceAccessName,
                                                                                        MFTEnums.AgentConfig_Flags.PingContacted)
                                    AnyServiceItem.SetAgentVersion(.AgentVersion)
                                End If
                            End If
                            If .IdxPath <> idxActionPath Then
                                DoCheckUnmappedPaths = True
                            End If
                            If .IdxPath > MaxIdxPath Then
                                MaxIdxPath = .IdxPath
                            End If
                            ' Agents cannot be backwards compatible with this feature
                            ' It is not set on the request side, but is 
                            ' set on the response side. Need to make sure it 
                            ' is reset here.
                            .OpenFlags = .OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_FullBackupAvailable
                            ' Convert Exception Data back to Exceptions
                            If .ResultExData IsNot Nothing Then
                                .ResultEx = .ResultExData.CreateMELRADEXException(MELRADEXMsgManager4.cMELRADEX)
                                .ResultExData = Nothing
                            End If
                            If Request.ex IsNot Nothing AndAlso .ResultEx Is Nothing AndAlso
                                .ActionResult = ActionPath.ActionResults.ActionResults_NotDone Then
                                .ResultEx = Request.ex.Clone
                                .ActionResult = ActionPath.ActionResults.ActionResults_MELRADEXComException
                            End If
                        End With
                    End If
                Next

                ' Now that request exceptions are in action paths, delete the request exception
                .ex = Nothing
                If DoCheckUnmappedPaths Then
                    Dim TmpActionPaths(MaxIdxPath) As ActionPath
                    For idxActionPath As Integer = 0 To UBound(.ActionPaths)
                        If .ActionPaths(idxActionPath) IsNot Nothing Then
                            TmpActionPaths(.ActionPaths(idxActionPath).IdxPath) = .ActionPaths(idxActionPath)
                        End If
                    Next
                    .ActionPaths = TmpActionPaths
                End If
            End If

            If .Flags And FileTaskRequest.RequestFlags.UnchunkedFile Then
                'Allows the response to show unchunked as well
                .Flags = .Flags Or FileTaskRequest.RequestFlags.Unchunked
                .Flags = .Flags And Not FileTaskRequest.RequestFlags.UnchunkedFile
            Else
                .Flags = .Flags And Not FileTaskRequest.RequestFlags.Unchunked
            End If

            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                    String.Format("QueueReceivedRequest RequestId={0}" & Environment.NewLine &
                                  "OriginComServerName={1}, SourceId={2}" &
                                  Environment.NewLine & "WhenToProcess={3}, RequestOrder={4:n0}",
                                  .RequestId.ToString,
                                  .OriginComServerName, .SourceId, .WhenToProcess, .RequestOrder),
                    True, True)
            End If

            'Translate the State Locks, if any - done in GetOrCreateJobState
            ' The program that sent the request, by the headers of its message, gets it back.
            If .ServiceItem Is Nothing Then .ServiceItem = ExtractHeaderValues(.SourceId, "", "")

            Dim JobState As JobStateItem = GetOrCreateJobState(Request)
            If JobState.CancelException IsNot Nothing Then
                'For the user connection that performs the cancel,
                'the request must be cancelled as well if 
                'the cancel status for the user has been set
                Request.FileAction = FileTaskRequest.ActionRequests.JobCancel
                Request.ex = JobState.CancelException
                JobState.CancelException = Nothing
            End If

            If Request.SourceId <> Guid.Empty Then
                Dim RequestToReturn As RequestToReturn = Nothing
                With CType(Request.ServiceItem, MELRADEXComServiceSetLib.ComServiceItem)
                    If Not .FileIOAnyCallbackConnections(Request.SourceId) Then
                        ' No callback connection. It was closed after the event was raised.
                        Request.ex = New MELRADEXException(MELRADEXMsgManager4.cMELRADEX, True, Nothing, 0,
                                                  String.Format(
                                                      "No available callback connection exists for '{0}', " &
                                                      "SourceId={1}. ", .DisplayName(False), Request.SourceId) _
                                                  & "FileIOConnectToService was not received. ", 50, MELRADEXCommon.EventCategory.Service, "")
                        CancelJobTasks(Request.JobId)
                        RequestToReturn = New RequestToReturn
                        RequestToReturn.Request = Request
                    ElseIf Request.ComServerNameUpper <> m_ServiceSet.LocalServiceItem.ComServerNameUpper AndAlso
                        Request.FileAction <> FileTaskRequest.ActionRequests.SQLGETBACKUPFILES AndAlso
                        Request.ComServerNameUpper <> MachineName.LocalMachineClusterName.ToUpperInvariant Then
                        ' Set error because it was for another machine
                        Request.ex = New MELRADEXException(
                            MELRADEXMsgManager4.cMELRADEX, True, Nothing, 0,
                            "An agent request was received that was intended for a different machine. " &
                                String.Format("Expected destination={0}, received by={1}",
                                              Request.ComServerName,
                                              MachineName.LocalMachine.ComputerName),
                            90,
                            MELRADEXCommon.EventCategory.Service, "")
                        RequestToReturn = New RequestToReturn
                        RequestToReturn.Request = Request
                    End If
                End With
                If RequestToReturn IsNot Nothing Then
                    'Queue this request as it must be returned to the endpoint because of the error
                    QueueRequestForReturn(RequestToReturn)
                    Exit Sub
                End If
            End If

            SyncLock m_ReceivedRequestQueue
                If Request.IsCopyAction AndAlso
                   NumActiveFileCopies >= MaxActiveFileCopies Then
                    'Too many concurrent file copies, delay this request until some slots free up

                    m_DelayedFileCopies.Enqueue(Request)
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        With Request
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("QueueReceivedRequest to m_DelayedFileCopies RequestId={0}, NumActiveFileCopies={1:n0}" &
                                                Environment.NewLine &
                                                "MaxActiveFileCopies={2:n0}, DelayedFileCopies.Count={3:n0}",
                                                .RequestId, NumActiveFileCopies,
                                                MaxActiveFileCopies,
                                                m_DelayedFileCopies.Count),
                                True, True)
                        End With
                    End If
                Else
                    'Queue the file copy itself or any other type of request
                    m_ReceivedRequestQueue.Enqueue(Request)
                    'Need to wake up m_ReceivedRequestAvailable
                    m_ReceviedRequestAvailable.Set()
                End If
            End SyncLock
        End With

    End Sub

    Friend Sub QueueDelayedFileCopies()
        SyncLock m_ReceivedRequestQueue
            Dim AvailableSlots As Integer = MaxActiveFileCopies - NumActiveFileCopies
            While m_DelayedFileCopies.Count > 0 AndAlso
                AvailableSlots > 0
                Dim Request As FileTaskRequest = m_DelayedFileCopies.Dequeue()
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With Request
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                            String.Format("QueueDelayedFileCopies RequestId={0}, WhenToProcess={1}, RequestOrder={2:n0}, DelayedFileCopies.Count={3:n0}",
                                          .RequestId, .WhenToProcess, .RequestOrder, m_DelayedFileCopies.Count),
                            True, True)
                    End With
                End If
                m_ReceivedRequestQueue.Enqueue(Request)
                'Need to wake up m_ReceivedRequestAvailable
                m_ReceviedRequestAvailable.Set()

                AvailableSlots -= 1
            End While
        End SyncLock
    End Sub

    Private Function GetOrCreateJobState(ByVal Request As FileTaskRequest) As JobStateItem

        Dim JobState As JobStateItem = Nothing
        Dim SaveJobStateInfo As Boolean = False

        If Request.MaxNetLoad = 0 Then
            Request.MaxNetLoad = 100
        End If

        SyncLock JobStatesLock
            If Not m_JobStates.TryGetValue(Request.JobId, JobState) Then
                JobState = New JobStateItem(Request.JobId)
                With JobState
                    .JobDisplayId = Request.JobDisplayId
                    .MaxDataBlocksize = Request.MaxDataBlocksize
                    .MaxNetLoad = Request.MaxNetLoad
                    .PeakBandwidth = Request.PeakBandwidth
                End With
                SaveJobStateInfo = True
                m_JobStates.Add(Request.JobId, JobState)
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(
                        String.Format("GetOrCreateJobState Created new JobState. m_JobStates.Count={0:n0}",
                                      m_JobStates.Count) & Environment.NewLine & JobState.ToString,
                        True, True)
                End If
            Else
                With JobState
                    If .JobDisplayId <> Request.JobDisplayId OrElse
                        .MaxDataBlocksize <> Request.MaxDataBlocksize OrElse
                        .MaxNetLoad <> Request.MaxNetLoad OrElse
                        .PeakBandwidth <> Request.PeakBandwidth Then
                        .JobDisplayId = Request.JobDisplayId
                        .MaxDataBlocksize = Request.MaxDataBlocksize
                        .MaxNetLoad = Request.MaxNetLoad
                        .PeakBandwidth = Request.PeakBandwidth
                        SaveJobStateInfo = True
                    End If
                End With
            End If
            JobState.LastJobReference = DateTime.UtcNow
        End SyncLock

        If SaveJobStateInfo Then
            MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(Request.JobId, Request.JobDisplayId, JobState.PeakBandwidth, JobState.MaxNetLoad / 100, MELRADEXMsgManager4.cMELRADEX)
        End If

        Return JobState

    End Function

#End Region 'QueueReceivedRequest

End Class
