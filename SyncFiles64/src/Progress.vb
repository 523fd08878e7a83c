' Collects the live progress of one sync run in a single PublisherInfo object and publishes it to
' status subscribers. Scan, copy and error code calls the Start and Increment methods. These
' change counters and messages under m_LockStatus and OR a StatusChangeFlags bit into StatusChange
' to mark which section is stale. SendStatus runs on the one-second timer, from JobCompleted, or
' on an immediate request; it pulls extra figures from the queue manager and lock controller,
' snapshots the record, clears the pending flags and sends each subscriber only the sections it
' asked for. StatusPublisherRequest and ConnectToSchedulerServers maintain the subscriber list,
' and CheckIfStatusTimerIsNeeded decides whether the timer runs.
Imports ZendaTec
Imports ZendaTec.StatusPackage
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib
Imports MELRADEXDBLib4
Imports SyncCommonLib

'Status tracking for a Sure Sync Run
'This object holds the info gathered for a user status
'  It provides the commands to increment various counters at the appropriate time as well as holding the timer used to report status
'  This object provides the commands to increment the Add, Change and Delete counters and accumulates the time spent in each Action
'  This object determines when sufficient time has elapsed to report status to clients and when to report only while running
Friend Class Progress
    Implements IDisposable

    Private Const ModuleName As String = "Progress"
    Public WaitingForPreview As Boolean
    ''' <summary>
    ''' Dispose stops and releases this timer; PingPreview works on cProgress.TimerPreview, stopping
    ''' it for the length of each ping and restarting it only when the ping returns no error.
    ''' </summary>
    Public TimerPreview As MELRADEXTimer
    ''' <summary>
    ''' Starts True so the first ComputeNumQueuedForRetry call that gets past its mode checks
    ''' queries the Queue table; RetryCountChanged sets it again and ComputeNumQueuedForRetry clears
    ''' it just before querying. It is written both inside and outside m_LockStatus.
    ''' </summary>
    Friend NeedRetryCounts As Boolean = True


    'Info captured with each status update
    Private _OfflinePathsMsg As String = ""
    ''' <summary>
    ''' Builds the suffix that each status message gets. It starts with the offline-root text from
    ''' BuildOfflinePathsMsg, then a line naming every service whose DelayFileCopies is True when
    ''' g_DelayFileCopies is set, then BackupRootScanMessage. Each part begins with vbCrLf, so the
    ''' result is either empty or starts with a line break. Example: no offline roots, delays on
    ''' services A and B and no scan message give a line break followed by the delay text ending in
    ''' "A, B".
    ''' </summary>
    Private ReadOnly Property OfflinePathsMsg() As String
        Get
            OfflinePathsMsg = ""
            If g_DelayFileCopies Then
                Dim ServiceNames() As String = (From s As ComServiceItem In ServiceSet.Values _
                        Where s.DelayFileCopies _
                        Select s.ComServerName).ToArray
                If ServiceNames.Count > 0 Then
                    OfflinePathsMsg &= vbCrLf & "File copies delayed due to too much activity on: " & Join(ServiceNames, ", ")
                End If
            End If
            If Len(BackupRootScanMessage) > 0 Then OfflinePathsMsg &= vbCrLf & BackupRootScanMessage
            ' The offline-root text goes in front only at the end, after the delay and scan parts
            ' have been appended into the property's own return variable.
            OfflinePathsMsg = _OfflinePathsMsg & OfflinePathsMsg
        End Get
    End Property
    ''' <summary>
    ''' Setting a new value flags Msgs and logs it but leaves Messages untouched; the text reaches
    ''' subscribers only when a later call such as StartInitTask or StartStep rebuilds Messages
    ''' through OfflinePathsMsg.
    ''' </summary>
    Friend Property BackupRootScanMessage As String
        Get
            Return _BackupRootScanMessage
        End Get
        Set(value As String)
            ' Assigning the same text again is a no-op, so repeated calls neither flag a resend
            ' nor fill the log.
            If value = _BackupRootScanMessage Then Return
            _BackupRootScanMessage = value
            SyncLock m_LockStatus
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
            End SyncLock
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("BackupRootScanMessage: " & BackupRootScanMessage, True, True)
        End Set
    End Property
    Dim _BackupRootScanMessage As String = ""
    ''' <summary>
    ''' The single live status record. Every writer holds m_LockStatus and ORs a StatusChangeFlags
    ''' bit into StatusChange; SendStatus reads that mask and resets it to None when it takes its
    ''' snapshot.
    ''' </summary>
    Private m_CurrentStatus As New PublisherInfo
    ''' <summary>
    ''' Status subscribers, each with its own StatusNeeds and its own pending StatusChanges.
    ''' SetLocalStatusService, ConnectToSchedulerServers and StatusPublisherRequest add entries; no
    ''' code in this class removes them.
    ''' </summary>
    Private m_SchedulerServers As New List(Of SchedulerServer)
    Private m_TimerStatus As MELRADEXTimer       'Time used to report status periodically
    Private m_LockStatus As New Object      'ObjectLock used as Lock point for any change to any status variable
    Private m_CurStep As Integer            'Current Pass Number
    Private m_FolderItemsLoaded As Integer  'Number of Folder Items Loaded From the File System  'N.B. It is assumed that the Folder Items loaded for the internal MirrorFolders are not counted as they are not aded to the collection.
    Private m_ScanningSingleFolder As Boolean   'Whether we are scanning a single folder.
    ''' <summary>
    ''' StatusPublisherRequest sets this when any subscriber asks for Diagnostics; SendStatus then
    ''' gathers active and queued tasks, and ComputeNumQueuedForRetry builds the detailed retry
    ''' list.
    ''' </summary>
    Private m_NeedDetailedStatus As Boolean     'Whether anybody needs detailed status report
    ''' <summary>
    ''' Set when any subscriber asks for Locks, making SendStatus fetch the lock list from
    ''' g_LockingController.
    ''' </summary>
    Private m_NeedLockStatus As Boolean         'Whether anybody needs LockStatus report
    ''' <summary>
    ''' Set when a Locks subscriber also asks for NoDownConverting; SendStatus passes it to
    ''' GetLockStatus as NeedsFullStatistics.
    ''' </summary>
    Private m_NeedAllLockStatus As Boolean      'Whether anybody needs all levels of LockStatus report
    ''' <summary>
    ''' ComputeNumQueuedForRetry pushes this five seconds past each query; RetryCountChanged resets
    ''' it to s_DateZero so the next call can query at once.
    ''' </summary>
    Private m_NextAllowedRetryCountCheck As Date = s_DateZero   'Next allowed time to recompute Retry Counts.

    ''' <summary>
    ''' The setter takes m_LockStatus but sets no StatusChange bit, so a new value does not by
    ''' itself cause a send.
    ''' </summary>
    Public Property CurrentStatusFlags() As StatusPackage.StatusPkg_Flags
        Get
            Return m_CurrentStatus.Flags
        End Get
        Set(ByVal Value As StatusPackage.StatusPkg_Flags)
            SyncLock m_LockStatus
                m_CurrentStatus.Flags = Value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Fills identity fields that stay fixed for the run and starts the job as Running with a zero
    ''' start time, which StartJob later replaces. The array fields begin as empty arrays, so the
    ''' length checks in SendStatus, ResetJobCounters and ComputeNumQueuedForRetry start from a
    ''' known empty state.
    ''' </summary>
    Public Sub New()
        'Initialize the PublisherInfo object with initial fixed values.
        With m_CurrentStatus
            .JobDisplayId = ServiceSet.JobDisplayId
            .JobId = ServiceSet.JobId
            .JobStatistics = New JobStatistics  'Clear any prior status info
            .RelationStatistics = New JobStatistics 'Clear any prior status info
            .JobId = ServiceSet.JobId
            .JobDisplayId = ServiceSet.JobDisplayId
            ' The publisher identity is the domain and user name of the account the process runs
            ' under, joined by a backslash.
            .PublisherUserId = Environment.UserDomainName & "\" & Environment.UserName
            .PublisherMachine = MachineName.LocalMachine.ComputerName
            .PublisherType = cMELRADEX.MELRADEXProgramId
            .JobStatus = New JobStatus
            With .JobStatus
                .JobCompletedTime = s_DateZero
                .JobStartTime = s_DateZero
                .JobStatus = JobObjectStatus.Running
                ' RelationStartTime starts at construction, so StepDuration has a value before the
                ' first StartStep.
                .RelationStartTime = Date.UtcNow
                .ServerName = MachineName.LocalMachine.ComputerName
            End With
            .ObjectChange = New ObjectChange
            With .ObjectChange
                'include the key fields needed to process the event locally on the watch machine
                .DBGuid = Guid.Empty
                .Flags = 0
                .JobId = ServiceSet.JobId
            End With
            .PendingActions = {}
            .FileActionStatuses = {}
            .QueuedForRetry = {}
            .LockStatuses = {}
        End With
    End Sub

#Region "Status Tracking"

    ''' <summary>
    ''' Perform special call against actual scheduler with Nothing as the Subscriber object.
    ''' </summary>
    Friend Sub SetLocalStatusService()
        ' Points the published ComServiceId at the local service. Only while no subscriber exists
        ' yet does it register that service with Information and ObjectChanges needs. Because
        ' Information is among them, a later CheckIfStatusTimerIsNeeded starts the status timer.
        m_CurrentStatus.ComServiceId = ServiceSet.LocalServiceItem.ComServerGuid
        If m_SchedulerServers.Count = 0 Then
            'Add the LocalServerItem with no subscription
            Dim OutSched As New SchedulerServer
            OutSched.ServiceItem = ServiceSet.LocalServiceItem
            OutSched.StatusNeeds.DetailsNeeded = SubscribeRequest.StatusDetailFlags.Information Or SubscribeRequest.StatusDetailFlags.ObjectChanges
            m_SchedulerServers.Add(OutSched)
        End If
    End Sub

    ''' <summary>
    ''' Read under m_LockStatus. In Preview run mode the name carries the preview label appended by
    ''' InitializeJob or StartJob.
    ''' </summary>
    Friend ReadOnly Property JobName() As String
        Get
            SyncLock m_LockStatus
                JobName = m_CurrentStatus.JobStatus.JobName
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Stays s_DateZero until JobCompleted sets it.
    ''' </summary>
    Friend ReadOnly Property JobCompletionTime() As Date
        Get
            SyncLock m_LockStatus
                JobCompletionTime = m_CurrentStatus.JobStatus.JobCompletedTime
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property JobStartTime() As Date
        Get
            SyncLock m_LockStatus
                JobStartTime = m_CurrentStatus.JobStatus.JobStartTime
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads RelationStartTime, which StartStep resets for relation runs with ClearStats and which
    ''' SetIntervalStartTime can override.
    ''' </summary>
    Friend ReadOnly Property StepStartTime() As Date
        Get
            SyncLock m_LockStatus
                StepStartTime = m_CurrentStatus.JobStatus.RelationStartTime
            End SyncLock
        End Get
    End Property

    Friend Sub SetIntervalStartTime(ByVal StartTime As Date)
        SyncLock m_LockStatus
            m_CurrentStatus.JobStatus.RelationStartTime = StartTime
        End SyncLock
    End Sub

    ''' <summary>
    ''' While JobCompletedTime is still s_DateZero, the job counts as running and the span runs to
    ''' now; after JobCompleted it is fixed. Example: started at 10:00 UTC and read at 10:05 while
    ''' running gives 5 minutes; completed at 10:07, it reads 7 minutes from then on.
    ''' </summary>
    Friend ReadOnly Property JobDuration() As TimeSpan
        Get
            SyncLock m_LockStatus
                With m_CurrentStatus.JobStatus
                    'Duration count from job start time
                    If .JobCompletedTime = s_DateZero Then
                        Return Date.UtcNow - .JobStartTime
                    Else
                        Return .JobCompletedTime - .JobStartTime
                    End If
                End With
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Always measured to the current time, even after the job has completed.
    ''' </summary>
    Friend ReadOnly Property StepDuration() As TimeSpan
        Get
            SyncLock m_LockStatus
                With m_CurrentStatus.JobStatus
                    'Duration count from start of Run
                    Return Date.UtcNow - .RelationStartTime
                End With
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' The getter reads without m_LockStatus. The setter flags JobInfo so subscribers receive the
    ''' new step total.
    ''' </summary>
    Friend Property StepCount() As Integer
        Get
            StepCount = m_CurrentStatus.JobStatus.NumSteps
        End Get
        Set(ByVal Value As Integer)
            SyncLock m_LockStatus
                m_CurrentStatus.JobStatus.NumSteps = Value
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.JobInfo
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns the result of Clone taken under the lock, so callers read figures that belong to one
    ''' moment instead of the live counters that other threads keep changing.
    ''' </summary>
    Friend ReadOnly Property CurrentJobStatistics() As JobStatistics
        Get
            SyncLock m_LockStatus
                CurrentJobStatistics = m_CurrentStatus.JobStatistics.Clone
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property CurrentRelationStatistics() As JobStatistics
        Get
            SyncLock m_LockStatus
                CurrentRelationStatistics = m_CurrentStatus.RelationStatistics.Clone
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Adds to both the run-wide and the per-relation totals and flags both sections. The two
    ''' therefore move together, except where ClearRelationStatistics or StartStep reset only the
    ''' relation side.
    ''' </summary>
    Friend Sub IncrementStepBytesCopied(ByVal NumBytes As Long)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.JobStatistics
                .BytesCopied += NumBytes
            End With
            With m_CurrentStatus.RelationStatistics
                .BytesCopied += NumBytes
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub

    ''' <summary>
    ''' Assigns rather than adds: the job total comes from JobSet and the relation total from the
    ''' given Job, so repeated calls simply refresh both values.
    ''' </summary>
    Friend Sub SaveBytesTransmitted(ByVal Job As JobItem)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            m_CurrentStatus.JobStatistics.BytesTransmitted = JobSet.BytesTransmitted
            m_CurrentStatus.RelationStatistics.BytesTransmitted = Job.BytesTransmitted
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only a real change flags Statistics, so frequent updates with the same count do not cause
    ''' sends.
    ''' </summary>
    Public Property QueuedFolderItems() As Integer
        Get
            QueuedFolderItems = m_CurrentStatus.JobStatistics.QueuedFolderItems
        End Get
        Set(ByVal Value As Integer)
            'Accept the update only if it has changed
            SyncLock m_LockStatus
                If m_CurrentStatus.JobStatistics.QueuedFolderItems <> Value Then
                    m_CurrentStatus.JobStatistics.QueuedFolderItems = Value
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns the live object, not a Clone, and takes no lock; anything changed through it
    ''' bypasses m_LockStatus and the StatusChange bookkeeping.
    ''' </summary>
    Public ReadOnly Property CurrentStatus() As PublisherInfo
        Get
            CurrentStatus = m_CurrentStatus
        End Get
    End Property

    ''' <summary>
    ''' Replaces Messages with Msg plus the offline suffix and flags Msgs. With SendImmediately True
    ''' it also marks the record for immediate sending and calls SendStatus after releasing the
    ''' lock, so the lock is not held while status goes out. ClearScanSubfolder defaults to True,
    ''' which blanks the subfolder shown by StartFolder.
    ''' </summary>
    Public Sub StartInitTask(ByVal Msg As String, Optional ByVal SendImmediately As Boolean = False, Optional ByVal ClearScanSubfolder As Boolean = True)
        SyncLock m_LockStatus
            If ClearScanSubfolder Then m_CurrentStatus.ScanSubFolder = ""
            m_CurrentStatus.Messages = Msg & OfflinePathsMsg
            ' This method only raises SendImmediately; SendStatus lowers it again when it takes
            ' its snapshot.
            If SendImmediately Then
                m_CurrentStatus.SendImmediately = SendImmediately
            End If
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
        End SyncLock
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("StartInitTask: " & Msg, True, True)
        If SendImmediately Then SendStatus()
    End Sub

    ''' <summary>
    ''' Sets name and type before StartJob. In Preview run mode the preview label is appended so
    ''' subscribers can tell a preview run apart. StartJob later overwrites the name with
    ''' JobSet.Name and appends the label again in that mode.
    ''' </summary>
    Public Sub InitializeJob(ByVal JobName As String, ByVal ObjType As SyncObjectTypes)
        SyncLock m_LockStatus
            m_CurrentStatus.JobStatus.JobName = JobName
            If SyncRunMode = SyncCommon.SyncRunModes.Preview Then
                m_CurrentStatus.JobStatus.JobName &= MELRADEX_Msg(MsgId.cMsgPreviewModeLabel)
            End If
            m_CurrentStatus.JobStatus.JobType = ObjType
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.JobInfo
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fills the run-specific part of the record: database identity, schedule, start time, DB
    ''' connection data and permission data. It flags Msgs, JobInfo, DBConnectInfo and ObjectChange
    ''' so the first send carries all of them. Errors are attached and rethrown, so a failure here
    ''' reaches the caller.
    ''' </summary>
    Public Sub StartJob()
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StartJob")
            SyncLock m_LockStatus
                With m_CurrentStatus
                    .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                    .JobDisplayId = ServiceSet.JobDisplayId
                    .JobId = ServiceSet.JobId
                    .ScheduleId = cSyncCommon.ScheduleId
                    ' A run with no schedule is identified by the negated Id of the first
                    ' relation; for example, a first relation Id of 7 gives ScheduleId -7.
                    ' JobStatus.ScheduleId below keeps the plain cSyncCommon.ScheduleId, which
                    ' stays 0 in that case.
                    If .ScheduleId = 0 AndAlso JobSet.Count > 0 Then
                        .ScheduleId = -JobSet(0).Id
                    End If
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
                    With .JobStatus
                        .DBGuid = m_CurrentStatus.DBGuid
                        .ExecId = cSyncCommon.ExecId
                        .FolderId = DesktopFolderId
                        .JobDisplayId = ServiceSet.JobDisplayId
                        .JobName = JobSet.Name
                        If SyncRunMode = SyncCommon.SyncRunModes.Preview Then
                            .JobName &= MELRADEX_Msg(MsgId.cMsgPreviewModeLabel)
                        End If
                        ' JobStartTime is set here, so JobDuration counts from StartJob and not
                        ' from construction.
                        .JobStartTime = Date.UtcNow
                        .JobStatus = JobObjectStatus.Running
                        .JobType = SyncObjType
                        .RelationId = 0
                        .ScheduleId = cSyncCommon.ScheduleId
                        .ServerName = MachineName.LocalMachine.ComputerName
                    End With
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.JobInfo
                    .DBConnectInfo = New DBConnectInfo
                    With .DBConnectInfo
                        .DBGuid = m_CurrentStatus.DBGuid
                        .JetPath = cAdoNet.JetPath
                        .SQLDBName = cAdoNet.SQLDBName
                        .SQLServerName = cAdoNet.SQLServerName
                        .Register1 = cAdoNet.Register1
                        .Register2 = cAdoNet.Register2
                        .SQLFailServer = cAdoNet.SQLFailoverPartner
                        ' Permissions are looked up for the first relation when the run has no
                        ' schedule, and with RelationId 0 otherwise. Group names and granted flags
                        ' come back as two parallel arrays, which PermissionsGranted later turns
                        ' into a dictionary.
                        Dim cObjSec As New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, cSyncCommon)
                        Dim RelationId As Integer
                        If cSyncCommon.ScheduleId = 0 AndAlso JobSet.Count > 0 Then
                            RelationId = JobSet(0).Id
                        End If
                        Dim PermissionsGranted As PermissionGrantedFlags() = Nothing
                        cObjSec.JobPermissions(DesktopFolderId, cSyncCommon.ScheduleId, RelationId, .PermissionsGroups, PermissionsGranted, cSyncDBAccess.Tables.Security)
                        .PermissionsGranted = PermissionsGranted
                    End With
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.DBConnectInfo
                    ' ObjectChange carries the same database Guid, so subscribers can match
                    ' object-change events to this database.
                    .ObjectChange.DBGuid = m_CurrentStatus.DBGuid
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ObjectChange
                End With
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' The timer runs only when the program is not terminating and some subscriber needs
    ''' Information, Diagnostics or Locks. The decision is made under the lock, and the timer is
    ''' started or stopped after the lock is released; each helper takes the lock on its own.
    ''' </summary>
    Public Sub CheckIfStatusTimerIsNeeded()
        Dim StatusNeeded As Boolean
        SyncLock m_LockStatus
            If TerminateProg Then
                StatusNeeded = False
            Else
                For Each Outsched As SchedulerServer In m_SchedulerServers
                    Dim NeedsDetails As SubscribeRequest.StatusDetailFlags = _
                        SubscribeRequest.StatusDetailFlags.Information Or _
                        SubscribeRequest.StatusDetailFlags.Diagnostics Or _
                        SubscribeRequest.StatusDetailFlags.Locks
                    ' A subscriber whose StatusNeeds is still Nothing does not count toward the
                    ' decision.
                    If Outsched.StatusNeeds IsNot Nothing AndAlso (Outsched.StatusNeeds.DetailsNeeded And NeedsDetails) <> 0 Then
                        StatusNeeded = True
                        Exit For
                    End If
                Next
            End If
        End SyncLock
        If StatusNeeded Then
            StartStatusTimer()
        Else
            StopStatusTimer()
        End If
    End Sub

    ''' <summary>
    ''' Creates the timer only when none exists, so repeated calls do not stack timers. The
    ''' one-second period and the SendStatus event type route each tick through StatusTimer_Elapsed
    ''' to SendStatus.
    ''' </summary>
    Private Sub StartStatusTimer()
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StartStatusTimer")
            SyncLock m_LockStatus
                If m_TimerStatus Is Nothing Then
                    m_TimerStatus = New MELRADEXTimer(1000, MELRADEXTimer.TimerTypes.SyncProgressTimer)
                    m_TimerStatus.EventType = EnumTimers.SendStatus
                    m_TimerStatus.StartTimer()
                End If
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' Stops and disposes the timer and clears the field, so a later StartStatusTimer can create a
    ''' fresh one.
    ''' </summary>
    Private Sub StopStatusTimer()
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StopStatusTimer")
            SyncLock m_LockStatus
                If m_TimerStatus IsNot Nothing Then
                    m_TimerStatus.StopTimer()
                    m_TimerStatus.Dispose()     'Remove reference to any added TimerQueue
                    m_TimerStatus = Nothing
                End If
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the start of a step or relation pass. IncrementStep advances the pass counter
    ''' published as CurStep. ClearStats resets the relation statistics and the step start time, but
    ''' only for Relation object types. Messages are reset to the offline suffix alone. Errors are
    ''' reported and not rethrown, so status problems do not stop the step.
    ''' </summary>
    Public Sub StartStep(ByVal StepName As String, ByVal RelId As Integer, ByVal ClearStats As Boolean, Optional ByVal IncrementStep As Boolean = False)
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StartStep " & StepName)
            SyncLock m_LockStatus
                'Initialize the Step data
                If IncrementStep Then m_CurStep += 1
                With m_CurrentStatus.JobStatus
                    .CurStep = m_CurStep
                    .RelationId = RelId
                    ' Appending an empty string turns a Nothing StepName into an empty string.
                    .RelationName = StepName & ""
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.JobInfo
                'Clear the OtherCounts if the ClearStats option is True and this is not a subsequent pass of multi-step
                If ClearStats AndAlso SyncObjType = SyncObjectTypes.Relation Then
                    m_CurrentStatus.JobStatus.RelationStartTime = Date.UtcNow
                    m_CurrentStatus.RelationStatistics = New JobStatistics
                    m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
                End If
                'Report offline paths in the Messages
                m_CurrentStatus.Messages = OfflinePathsMsg
                ' Multi-step relation runs log an audit event at the start of each step.
                If m_CurrentStatus.JobStatus.NumSteps > 1 AndAlso SyncObjType = SyncObjectTypes.Relation Then
                    cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Audit, _
                                         MELRADEXCommon.EventCategory.StepStart, _
                                         String.Format(MELRADEX_Msg(MsgId.cMsgCompOfStep), StepName), _
                                         s_DateZero, _
                                         "", _
                                         False, _
                                         "", _
                                         False, _
                                         0, _
                                         0, _
                                         RelId)

                End If
            End SyncLock
            ' In TestScript run mode each step is pushed out at once instead of waiting for the
            ' next timer tick.
            If SyncRunMode = SyncCommon.SyncRunModes.TestScript Then
                SyncLock m_LockStatus
                    m_CurrentStatus.SendImmediately = True
                End SyncLock
                SendStatus()
            End If
            ' A subscriber search is requested at every step, but ConnectToSchedulerServers lets
            ' through at most one unforced attempt per hour.
            ConnectToSchedulerServers()
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the per-folder item counter used by IncrementItemsRead and sets the scan message. A
    ''' folder scan whose PrimaryFileName ends in "*" is a tree scan, and any other folder scan is a
    ''' single-folder scan; a request that is not a folder scan shows only the offline suffix. The
    ''' log line is built under the lock and written after it is released.
    ''' </summary>
    Public Sub StartFolder(ByVal TriggerRequest As FileTaskRequest)
        Dim MsgStr As String
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
            m_FolderItemsLoaded = 0
            m_ScanningSingleFolder = True
            m_CurrentStatus.ScanSubFolder = CurJobItem.SubDir
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
            With TriggerRequest
                If .IsFolderScan Then
                    If .PrimaryFileName.EndsWith("*") Then
                        m_ScanningSingleFolder = False
                        m_CurrentStatus.Messages = MELRADEX_Msg(MsgId.cMsgScanningFolderTree)
                    Else
                        m_CurrentStatus.Messages = MELRADEX_Msg(MsgId.cMsgScanningFolder)
                    End If
                    m_CurrentStatus.Messages &= cSyncWatch.DisplayScanReason(TriggerRequest.Flags) & OfflinePathsMsg
                Else
                    m_CurrentStatus.Messages = OfflinePathsMsg
                End If
            End With
            MsgStr = "StartFolder " & CurJobItem.SubDir & vbCrLf & m_CurrentStatus.Messages
        End SyncLock
        cMELRADEX.cMELRADEXLog.InsertMsg(MsgStr, , True)
    End Sub

    ''' <summary>
    ''' Rebuilds the progress text only on every 1000th item: items 1000, 2000 and 3000 update it,
    ''' item 2999 does not. Msgs is flagged on every call, including calls that leave the text
    ''' unchanged.
    ''' </summary>
    Public Sub IncrementItemsRead()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
            Const MsgBump As Integer = 1000
            m_FolderItemsLoaded += 1
            If (m_FolderItemsLoaded Mod MsgBump) = 0 Then
                If m_ScanningSingleFolder Then
                    m_CurrentStatus.Messages = MELRADEX_Msg(MsgId.cMsgScanningFolder)
                Else
                    m_CurrentStatus.Messages = MELRADEX_Msg(MsgId.cMsgScanningFolderTree)
                End If
                m_CurrentStatus.Messages &= String.Format(MELRADEX_Msg(MsgId.cMsgLoopStatus), m_FolderItemsLoaded) & OfflinePathsMsg
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Freezes JobDuration by setting the completion time, records the next run time and sets a
    ''' finished or cancelled message, adding CancelReason on its own line when one is given. The
    ''' record is marked for immediate sending, and SendStatus runs after the lock is released.
    ''' </summary>
    Public Sub JobCompleted(ByVal NextExecution As Date, Optional ByVal CancelReason As String = "")
        Dim StkLvl As Integer = cMELRADEX.MELRADEX_RoutinePush("Progress.JobCompleted")
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.JobInfo Or PublisherInfo.StatusChangeFlags.Msgs
            m_CurrentStatus.JobStatus.JobCompletedTime = Date.UtcNow
            m_CurrentStatus.JobStatus.NextExecution = NextExecution
            'Report finish of Backup operation in the Messages
            If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob Then
                ' A cancel is detected from the global SyncStatus, not from CancelReason, so a
                ' reason passed on a normal finish is not shown.
                m_CurrentStatus.Messages = String.Format(MELRADEX_Msg(MsgId.cMsgEndJob), SyncObjTypeName)
                If Len(CancelReason) > 0 Then
                    m_CurrentStatus.Messages &= vbCrLf & CancelReason
                End If
            Else
                m_CurrentStatus.Messages = String.Format(MELRADEX_Msg(MsgId.cMsgFinished), SyncObjTypeName)
            End If
            m_CurrentStatus.Messages &= OfflinePathsMsg
            m_CurrentStatus.SendImmediately = True
        End SyncLock
        SendStatus()
        cMELRADEX.MELRADEX_RoutinePop(StkLvl)
    End Sub

    ''' <summary>
    ''' Each counter method from here through IncrementAltered updates JobStatistics and
    ''' RelationStatistics in one lock hold and flags both sections, so a single SendStatus snapshot
    ''' holds both new values or neither.
    ''' </summary>
    Public Sub IncrementFolderAndSubScans()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.JobStatistics
                .FolderAndSubScans += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            With m_CurrentStatus.RelationStatistics
                .FolderAndSubScans += 1
            End With
        End SyncLock
    End Sub
    Public Sub IncrementFolderSingleScans()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.JobStatistics
                .FolderSingleScans += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            With m_CurrentStatus.RelationStatistics
                .FolderSingleScans += 1
            End With
        End SyncLock
    End Sub
    Public Sub IncrementFolderScans()
        SyncLock m_LockStatus
            With m_CurrentStatus.JobStatistics
                .FoldersScanned += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.RelationStatistics
                .FoldersScanned += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub
    Public Sub IncrementFolderRootScans()
        SyncLock m_LockStatus
            With m_CurrentStatus.JobStatistics
                .FolderRootScans += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.RelationStatistics
                .FolderRootScans += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub
    ''' <summary>
    ''' Alert and resolved-alert counts are copied from the alert object rather than counted here,
    ''' so they track it when alerts are resolved. Warning and any higher severity count as a
    ''' warning. AssertError is counted as an exception only when it compares below Warning, because
    ''' the &gt;= test is made first. Any other severity only refreshes the alert counts.
    ''' </summary>
    Public Sub IncrementErrors(ByVal Severity As MELRADEXCommon.EventSeverity)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            m_CurrentStatus.JobStatistics.NumAlerts = cSyncCommon.cAlertMessage.NumCurrentAlerts
            m_CurrentStatus.JobStatistics.NumResolvedAlerts = cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts
            If Severity >= MELRADEXCommon.EventSeverity.Warning Then
                With m_CurrentStatus.JobStatistics
                    .NumWarnings += 1
                End With
                With m_CurrentStatus.RelationStatistics
                    .NumWarnings += 1
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            ElseIf Severity = MELRADEXCommon.EventSeverity.AssertError Then
                With m_CurrentStatus.JobStatistics
                    .NumExceptions += 1
                End With
                With m_CurrentStatus.RelationStatistics
                    .NumExceptions += 1
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Also bumps FullScanNumFiles on CurJobItem for each scanned item, under the same lock.
    ''' </summary>
    Public Sub IncrementScanned(ByVal IsDir As Boolean)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.JobStatistics
                .FilesScanned += 1
            End With
            With m_CurrentStatus.RelationStatistics
                .FilesScanned += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            CurJobItem.FullScanNumFiles += 1
        End SyncLock
    End Sub
    ''' <summary>
    ''' Count lets a caller add several items at once, and IsDir picks the folder counters over the
    ''' file counters. Example: IncrementAdded(True, 3) adds 3 to FoldersAdded in both statistics
    ''' sets.
    ''' </summary>
    Public Sub IncrementAdded(ByVal IsDir As Boolean, Optional ByVal Count As Integer = 1)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            If IsDir Then
                With m_CurrentStatus.JobStatistics
                    .FoldersAdded += Count
                End With
                With m_CurrentStatus.RelationStatistics
                    .FoldersAdded += Count
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            Else
                With m_CurrentStatus.JobStatistics
                    .FilesAdded += Count
                End With
                With m_CurrentStatus.RelationStatistics
                    .FilesAdded += Count
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same shape as IncrementAdded, applied to the deleted counters.
    ''' </summary>
    Public Sub IncrementDeleted(ByVal IsDir As Boolean, Optional ByVal Count As Integer = 1)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            If IsDir Then
                With m_CurrentStatus.JobStatistics
                    .FoldersDeleted += Count
                End With
                With m_CurrentStatus.RelationStatistics
                    .FoldersDeleted += Count
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            Else
                With m_CurrentStatus.JobStatistics
                    .FilesDeleted += Count
                End With
                With m_CurrentStatus.RelationStatistics
                    .FilesDeleted += Count
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Replacements have no folder form, so only FilesReplaced moves.
    ''' </summary>
    Public Sub IncrementReplaced()
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            With m_CurrentStatus.JobStatistics
                .FilesReplaced += 1
            End With
            With m_CurrentStatus.RelationStatistics
                .FilesReplaced += 1
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub
    ''' <summary>
    ''' Altered items are counted one at a time; this method has no Count argument.
    ''' </summary>
    Public Sub IncrementAltered(ByVal IsDir As Boolean)
        SyncLock m_LockStatus
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            If IsDir Then
                With m_CurrentStatus.JobStatistics
                    .FoldersAltered += 1
                End With
                With m_CurrentStatus.RelationStatistics
                    .FoldersAltered += 1
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            Else
                With m_CurrentStatus.JobStatistics
                    .FilesAltered += 1
                End With
                With m_CurrentStatus.RelationStatistics
                    .FilesAltered += 1
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Zeroes the add, alter, delete, replace, byte-copied, warning and exception counters in both
    ''' statistics sets and empties the active-task list. Scan counts, bytes transmitted, alert
    ''' counts and queue figures keep their values.
    ''' </summary>
    Public Sub ResetJobCounters()
        SyncLock m_LockStatus
            With m_CurrentStatus.JobStatistics
                .BytesCopied = 0
                .FilesAdded = 0
                .FilesAltered = 0
                .FilesDeleted = 0
                .FilesReplaced = 0
                .FoldersAdded = 0
                .FoldersAltered = 0
                .FoldersAltered = 0
                .FoldersDeleted = 0
                .NumExceptions = 0
                .NumWarnings = 0
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            m_CurrentStatus.FileActionStatuses = {}
            With m_CurrentStatus.RelationStatistics
                .BytesCopied = 0
                .FilesAdded = 0
                .FilesAltered = 0
                .FilesDeleted = 0
                .FilesReplaced = 0
                .FoldersAdded = 0
                .FoldersAltered = 0
                .FoldersAltered = 0
                .FoldersDeleted = 0
                .NumExceptions = 0
                .NumWarnings = 0
            End With
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub
#End Region

#Region "Constructor & Destructor"
    ''' <summary>
    ''' The public Dispose passes False, so the routine-stack branch runs instead of the finalize
    ''' log message, and finalization is then suppressed.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Stops and releases both timers. Errors are reported instead of rethrown.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If Not m_TimerStatus Is Nothing Then
                m_TimerStatus.StopTimer()
                m_TimerStatus.Dispose()
                m_TimerStatus = Nothing
            End If
            If Not TimerPreview Is Nothing Then
                TimerPreview.StopTimer()
                TimerPreview.Dispose()
                TimerPreview = Nothing
            End If
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Progress.Finalize called", True, True)
            Else
                Dim StkLvl As Integer
                StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.Dispose")
                cMELRADEX.MELRADEX_RoutinePop(StkLvl)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Timer Event Routines"
    'Handles the timer elapsed event which will result in sending a status update
    Friend Sub StatusTimer_Elapsed(ByVal Timer As MELRADEXTimer)
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StatusTimer_Elapsed")
            ' The timer's EventType selects the action; EnumTimers.SyncWatch and any other value
            ' fall through and do nothing here.
            Select Case CType(Timer.EventType, EnumTimers)
                Case EnumTimers.SendStatus
                    SendStatus()
                Case EnumTimers.PingPreview
                    PingPreview()
            End Select
            ' Keeps the period at one second or more, so a timer created with a shorter interval
            ' is slowed down after its first tick.
            If Timer.Interval < 1000 Then Timer.Interval = 1000
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub
#End Region

#Region "Status Sending"
    ''' <summary>
    ''' Starts the relation totals afresh without touching the run-wide totals, and flags the
    ''' section so subscribers receive the zeros.
    ''' </summary>
    Friend Sub ClearRelationStatistics()
        SyncLock m_LockStatus
            m_CurrentStatus.RelationStatistics = New JobStatistics
            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gathers live figures from the agents, queue manager and lock controller into
    ''' m_CurrentStatus, snapshots the record and clears its pending flags. It then sends each
    ''' subscriber only the sections that have changed and that the subscriber wants. Within this
    ''' method m_LockStatus is taken in short sections and is not held during queue manager, lock
    ''' controller, subscription or publish calls. Unexpected errors are reported, not rethrown.
    ''' </summary>
    Public Sub SendStatus()
        ' A Static Mutex, one per Progress instance, serializes whole SendStatus runs between the
        ' timer thread and direct callers, so snapshots and per-subscriber pending flags never
        ' interleave. A Mutex can be re-entered by the thread that owns it.
        Static LastSimplifyMutex As New System.Threading.Mutex(False)

        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.SendStatus")
            ' The agent list is taken before waiting on the mutex; its journal counters are summed
            ' below.
            Dim ServiceList As List(Of ComServiceItem) = ServiceSet.CloneAgentList
            LastSimplifyMutex.WaitOne()

            Dim ActiveFiles As List(Of FileActionStatus) = Nothing
            Dim StatusInfo As PublisherInfo
            Dim NeedsActiveFiles As Boolean
            Dim NeedsLockStatus As Boolean
            Dim NeedsFullStatistics As Boolean

            SyncLock m_LockStatus
                ' The need flags are copied once, so the whole send follows one view even if
                ' StatusPublisherRequest changes them meanwhile.
                NeedsActiveFiles = m_NeedDetailedStatus
                NeedsLockStatus = m_NeedLockStatus
                NeedsFullStatistics = m_NeedAllLockStatus
                With m_CurrentStatus.JobStatistics
                    ' Alert counts are re-read here as well as in IncrementErrors, so alerts
                    ' resolved elsewhere still reach subscribers.
                    If (m_CurrentStatus.JobStatistics.NumAlerts <> cSyncCommon.cAlertMessage.NumCurrentAlerts) OrElse _
                        (m_CurrentStatus.JobStatistics.NumResolvedAlerts <> cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts) Then
                        m_CurrentStatus.JobStatistics.NumAlerts = cSyncCommon.cAlertMessage.NumCurrentAlerts
                        m_CurrentStatus.JobStatistics.NumResolvedAlerts = cSyncCommon.cAlertMessage.NumCurrentResolvedAlerts
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                    End If

                    ' Journal totals are recomputed from scratch as sums over all agents, and
                    ' Statistics is flagged only when the sum moved. Example: 10 processed plus 5
                    ' skipped before and 12 plus 5 now gives 15 against 17, so the section is
                    ' resent.
                    Dim SaveCount As Int64 = .JournalItemsSkipped + .JournalItemsProcessed
                    .JournalItemsProcessed = 0
                    .JournalItemsSkipped = 0
                    For Each ServiceItem As ComServiceItem In ServiceList
                        .JournalItemsProcessed += ServiceItem.JrnlNumItemsReturned
                        .JournalItemsSkipped += ServiceItem.JrnlNumItemsSkipped
                    Next
                    If SaveCount <> .JournalItemsSkipped + .JournalItemsProcessed Then
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                    End If
                End With
            End SyncLock

            'Pull data from the Workers for their Active Tasks
            If NeedsActiveFiles AndAlso Not cQueueMgr Is Nothing Then
                ActiveFiles = Nothing
                ' Once the job is cancelling, active tasks are reported as none without asking the
                ' queue manager.
                If cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.CancelJob Then
                    ActiveFiles = New List(Of FileActionStatus)
                Else
                    'Get the Active Tasks (retains Which Tasks are Active)
                    cQueueMgr.GetActiveFileCopyStatus(ActiveFiles)
                End If
                SyncLock m_LockStatus
                    ' An empty or missing list clears any previously published tasks and the task
                    ' count, flagging only what actually changed.
                    If ActiveFiles Is Nothing OrElse ActiveFiles.Count = 0 Then
                        If (Not m_CurrentStatus.FileActionStatuses Is Nothing) AndAlso m_CurrentStatus.FileActionStatuses.Length <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ActiveTasks
                            m_CurrentStatus.FileActionStatuses = {}
                        End If
                        If m_CurrentStatus.JobStatistics.NumActiveTasks <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                            m_CurrentStatus.JobStatistics.NumActiveTasks = 0
                        End If
                    Else
                        'begin with all new
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ActiveTasks
                        ' At most 30 active tasks are published. Entries with a negative
                        ' BytesTransmitted are removed first, scanning from the end, and then
                        ' plain entries are removed from the end. Example: 35 entries with 3
                        ' negatives lose those 3, leaving 32, then the last 2, leaving 30.
                        Dim MaxItemCount As Integer = 30 'current MFT limit for 3 paths and typical file sizes.
                        If ActiveFiles.Count > MaxItemCount Then
                            'Just for safety, first remove any that have not reported status
                            For i As Integer = ActiveFiles.Count - 1 To 0 Step -1
                                If ActiveFiles(i).BytesTransmitted < 0 Then
                                    ActiveFiles.RemoveAt(i)
                                    If ActiveFiles.Count <= MaxItemCount Then Exit For
                                End If
                            Next
                            If ActiveFiles.Count > MaxItemCount Then
                                For i As Integer = ActiveFiles.Count - 1 To 0 Step -1
                                    ActiveFiles.RemoveAt(i)
                                    If ActiveFiles.Count <= MaxItemCount Then Exit For
                                Next
                            End If
                        End If
                        m_CurrentStatus.FileActionStatuses = ActiveFiles.ToArray
                        If m_CurrentStatus.JobStatistics.NumActiveTasks <> ActiveFiles.Count Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                            m_CurrentStatus.JobStatistics.NumActiveTasks = ActiveFiles.Count
                        End If
                    End If
                End SyncLock
                Dim JrnlQueueTime As Date
                Dim NumJrnlItemsQueued As Integer = cQueueMgr.JrnlWorkQueueCount(JrnlQueueTime)
                SyncLock m_LockStatus
                    If m_CurrentStatus.JobStatistics.QueuedJrnlEvents <> NumJrnlItemsQueued Then
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                        m_CurrentStatus.JobStatistics.QueuedJrnlEvents = NumJrnlItemsQueued
                    End If
                End SyncLock

                'Pull data from the Workers for their Queued Tasks
                Dim PendingActions As List(Of FileActionStatus) = Nothing
                Dim NumWorkItems As Integer
                Dim FileName As String = ""
                ' NumQueuedTasks takes NumWorkItems as returned, not the length of the pending
                ' list.
                cQueueMgr.GetQueuedEventStatus(PendingActions, NumWorkItems, FileName)
                SyncLock m_LockStatus
                    If PendingActions Is Nothing OrElse PendingActions.Count = 0 Then
                        If Not (m_CurrentStatus.PendingActions Is Nothing OrElse m_CurrentStatus.PendingActions.Length <= 0) Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.WorkQueue
                            m_CurrentStatus.PendingActions = {}
                        End If
                        If m_CurrentStatus.JobStatistics.NumQueuedTasks <> 0 Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                            m_CurrentStatus.JobStatistics.NumQueuedTasks = 0
                        End If
                    Else
                        ' The pending list is replaced only when its length differs or when any
                        ' entry's FileName, SourceRoot or joined DestRoots differs, so an
                        ' unchanged queue does not resend WorkQueue. Appending an empty string
                        ' lets a Nothing SourceRoot compare equal to an empty one.
                        Dim NotSame As Boolean
                        If m_CurrentStatus.PendingActions Is Nothing _
                                OrElse m_CurrentStatus.PendingActions.Length <> PendingActions.Count Then
                            NotSame = True
                        Else
                            For i As Integer = 0 To PendingActions.Count - 1
                                If m_CurrentStatus.PendingActions(i).FileName <> PendingActions(i).FileName OrElse _
                                    m_CurrentStatus.PendingActions(i).SourceRoot & "" <> PendingActions(i).SourceRoot & "" OrElse _
                                    Join(m_CurrentStatus.PendingActions(i).DestRoots, "|") <> Join(PendingActions(i).DestRoots, "|") Then
                                    NotSame = True
                                    Exit For
                                End If
                            Next
                        End If
                        If NotSame Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.WorkQueue
                            m_CurrentStatus.PendingActions = PendingActions.ToArray
                        End If
                        If m_CurrentStatus.JobStatistics.NumQueuedTasks <> NumWorkItems Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                            m_CurrentStatus.JobStatistics.NumQueuedTasks = NumWorkItems
                        End If
                    End If
                End SyncLock
            End If

            If NeedsLockStatus AndAlso Not g_LockingController Is Nothing Then
                ' If any subscriber still has FullLockStatus pending, from StatusPublisherRequest
                ' or an earlier failed send, ResendLocks is passed to GetLockStatus;
                ' NeedsFullStatistics carries the NoDownConverting request.
                Dim ResendLocks As Boolean = False
                SyncLock m_LockStatus
                    For Each SchedSvr As SchedulerServer In m_SchedulerServers
                        If (SchedSvr.StatusChanges And PublisherInfo.StatusChangeFlags.FullLockStatus) <> 0 Then
                            ResendLocks = True
                            Exit For
                        End If
                    Next
                End SyncLock
                Dim OutLockStatuses As Dictionary(Of Guid, LockStatus) = Nothing
                Dim NumLocks As Integer = g_LockingController.GetLockStatus(OutLockStatuses, NeedsFullStatistics, ResendLocks)
                SyncLock m_LockStatus
                    If m_CurrentStatus.JobStatistics.NumLocks <> NumLocks Then
                        m_CurrentStatus.JobStatistics.NumLocks = NumLocks
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                    End If
                    ' A Nothing lock list leaves the previous LockStatusList in place and does not
                    ' flag Locks.
                    If Not OutLockStatuses Is Nothing Then
                        m_CurrentStatus.LockStatusList = OutLockStatuses
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Locks
                    End If
                End SyncLock
            ElseIf NeedsActiveFiles AndAlso Not g_LockingController Is Nothing Then
                ' Without a lock subscriber, detailed-status subscribers still receive the count
                ' of active locks.
                Dim NumLocks As Integer = g_LockingController.NumActiveLocks
                SyncLock m_LockStatus
                    If NumLocks <> m_CurrentStatus.JobStatistics.NumLocks Then
                        m_CurrentStatus.JobStatistics.NumLocks = NumLocks
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                    End If
                End SyncLock
            End If

            'Data Collection is complete, clone the object.
            Dim SendStatusChanges As PublisherInfo.StatusChangeFlags = PublisherInfo.StatusChangeFlags.None

            ' Static per instance, so it keeps the time of the last successful publish across
            ' calls.
            Static LastStatusMsgSendTime As Date = Date.UtcNow
            SyncLock m_LockStatus
                If m_CurrentStatus.StatusChange = PublisherInfo.StatusChangeFlags.None Then
                    ' Keep-alive: when nothing changed, detailed status is wanted and 40 seconds
                    ' or more have passed since the last publish, ActiveTasks is flagged so the
                    ' task list goes out again. Example: with the last send at 12:00:00, an idle
                    ' call at 12:00:41 sends and one at 12:00:39 does not.
                    If NeedsActiveFiles AndAlso (Date.UtcNow - LastStatusMsgSendTime).TotalSeconds >= 40 Then
                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ActiveTasks
                        If m_CurrentStatus.FileActionStatuses Is Nothing Then m_CurrentStatus.FileActionStatuses = {}
                    End If
                End If
                ' The snapshot and the reset of StatusChange and SendImmediately happen in one
                ' lock hold, so a change made after this point is flagged for the next call
                ' instead of being lost.
                SendStatusChanges = m_CurrentStatus.StatusChange
                StatusInfo = m_CurrentStatus.Clone(PublisherInfo.StatusChangeFlags.All)
                ' LockStatusList is attached to the snapshot separately from the Clone call.
                StatusInfo.LockStatusList = m_CurrentStatus.LockStatusList
                m_CurrentStatus.SendImmediately = False
                m_CurrentStatus.StatusChange = PublisherInfo.StatusChangeFlags.None
            End SyncLock

            'Send status to all clients
            Dim SourceIdx As Integer = -1
            ' Subscribers are walked by index, re-reading the list under the lock each time,
            ' because StatusPublisherRequest and ConnectToSchedulerServers can add entries while
            ' sends are in progress.
            While True
                SourceIdx += 1
                Dim OutSched As SchedulerServer = Nothing
                SyncLock m_LockStatus
                    If SourceIdx >= m_SchedulerServers.Count Then Exit While
                    OutSched = m_SchedulerServers(SourceIdx)
                End SyncLock
                With OutSched
                    ' A disconnected subscriber is skipped until its NextConnectAttempt. When that
                    ' time is due, SendStatusSubscription reconnects it, and only a True result
                    ' lets this send go on.
                    If Not .ServiceItem.StatusConnected Then
                        If Date.UtcNow < .NextConnectAttempt Then Continue While
                        If Not SendStatusSubscription(OutSched) Then Continue While
                    End If
                    ' Pending flags accumulate per subscriber, and then the sections it did not
                    ' subscribe to are masked out. Example: a subscriber with only Information
                    ' keeps Msgs, JobInfo and Statistics but never receives ObjectChange,
                    ' DBConnectInfo, ActiveTasks, WorkQueue, Retries, Locks or RelationStatistics.
                    .StatusChanges = .StatusChanges Or SendStatusChanges
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ObjectChanges) = 0 Then
                        .StatusChanges = .StatusChanges And Not PublisherInfo.StatusChangeFlags.ObjectChange
                    End If
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.DBConnectInfo) = 0 Then
                        .StatusChanges = .StatusChanges And Not PublisherInfo.StatusChangeFlags.DBConnectInfo
                    End If
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Information) = 0 Then
                        .StatusChanges = .StatusChanges And Not _
                            (PublisherInfo.StatusChangeFlags.Msgs _
                            Or PublisherInfo.StatusChangeFlags.JobInfo _
                            Or PublisherInfo.StatusChangeFlags.Statistics)
                    End If
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.ActiveFileCopies) = 0 Then
                        .StatusChanges = .StatusChanges And Not PublisherInfo.StatusChangeFlags.ActiveTasks
                    End If
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.QueuedFiles) = 0 Then
                        .StatusChanges = .StatusChanges And Not _
                            (PublisherInfo.StatusChangeFlags.WorkQueue _
                            Or PublisherInfo.StatusChangeFlags.Retries)
                    End If
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Locks) = 0 Then
                        .StatusChanges = .StatusChanges And Not PublisherInfo.StatusChangeFlags.Locks
                    End If
                    ' Relation statistics go only to subscribers asking for Statistics, and only
                    ' in Relation runs.
                    If (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Statistics) = 0 _
                            OrElse SyncObjType <> SyncObjectTypes.Relation Then
                        .StatusChanges = .StatusChanges And Not PublisherInfo.StatusChangeFlags.RelationStatistics
                    End If
                    'Lastly, send it or not
                    If .StatusChanges = PublisherInfo.StatusChangeFlags.None Then Continue While
                    ' One failure timestamp is shared by all subscribers and kept across calls;
                    ' any successful publish resets it to s_DateZero.
                    Static StatusServiceConnectFailTime As Date = s_DateZero
                    Try
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cloning CurrentStatus for StatusNeeded={0}, for Destination={1}", _
                               .StatusChanges.ToString, .ServiceItem.DisplayTraceName), True, True)
                        End If
                        ' Each subscriber gets its own Clone limited to its flags; the
                        ' product-category and lock adjustments below are made on that object.
                        Dim DestStatus As PublisherInfo = StatusInfo.Clone(.StatusChanges)
                        ' For a subscriber other than the local service in the first tested
                        ' ProductCategory, statistics are marked released and object changes are
                        ' dropped. In the second tested category the package is flagged as
                        ' carrying no locks.
                        If Not Object.ReferenceEquals(.ServiceItem, ServiceSet.LocalServiceItem) AndAlso cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncStation Then
                            DestStatus.Flags = DestStatus.Flags Or StatusPackage.StatusPkg_Flags.ReleaseStatistics
                            DestStatus.ObjectChange = Nothing
                            DestStatus.StatusChange = DestStatus.StatusChange And Not PublisherInfo.StatusChangeFlags.ObjectChange
                        ElseIf cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncCdp Then
                            DestStatus.Flags = DestStatus.Flags Or StatusPackage.StatusPkg_Flags.Nolocks
                        End If
                        'Set the Locks updated if indecated
                        If (.StatusChanges And PublisherInfo.StatusChangeFlags.FullLockStatus) <> 0 Then
                            ' FullLockStatus is not removed by any of the masks above, so a
                            ' pending full-lock request is always carried into the outgoing
                            ' package.
                            DestStatus.StatusChange = DestStatus.StatusChange Or PublisherInfo.StatusChangeFlags.FullLockStatus
                        End If
                        DestStatus.LockStatusList = StatusInfo.LockStatusList
                        DestStatus.PublisherDetailLevel = .StatusNeeds.DetailsNeeded
                        ' The subscriber's pending flags are cleared before sending. A failure
                        ' below sets them to All, so nothing is lost for the next attempt.
                        .StatusChanges = PublisherInfo.StatusChangeFlags.None
                        'Send the status to the SendItem in blocks that will fit the pipe.
                        While DestStatus.StatusChange <> PublisherInfo.StatusChangeFlags.None
                            ' MoveStatus hands back the next piece, limited by half of the buffer
                            ' size less 2048; the loop ends when DestStatus has no flags left or a
                            ' piece comes back empty. Example: a buffer size of 65536 gives (65536
                            ' - 2048) >> 1 = 31744.
                            Dim RecStatusSend As PublisherInfo = DestStatus.MoveStatus((ServiceConfig.DefaultMaxBuffSize - 2048) >> 1, .LockStatusSent, (.StatusNeeds.DetailsNeeded And SubscribeRequest.StatusDetailFlags.NoDownConverting) <> 0)
                            'Run through LockStatuses stablizing JobId for comparison purposes.
                            If RecStatusSend.LockStatuses IsNot Nothing Then
                                For Each LkSt As LockStatus In RecStatusSend.LockStatuses
                                    LkSt.JobKey = ServiceSet.JobKey
                                Next
                            End If
                            If RecStatusSend.StatusChange = PublisherInfo.StatusChangeFlags.None Then
                                Exit While
                            Else
                                .ServiceItem.StatusPublish(RecStatusSend)
                                LastStatusMsgSendTime = Date.UtcNow
                                StatusServiceConnectFailTime = s_DateZero
                            End If
                        End While
                    Catch spiex As DorleTra.MELRADEXException
                        ' A send failure is logged as Information. The first failure records the
                        ' time, and a failure 60 seconds or more later with no successful send in
                        ' between cancels the job. Example: failures at 0 s and 30 s only log, and
                        ' another at 61 s sets CancelJob. The subscriber is then owed a full
                        ' resend.
                        If StatusServiceConnectFailTime > s_DateZero Then
                            If (Date.UtcNow - StatusServiceConnectFailTime).TotalSeconds >= 60 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Unable to send status for over 60 seconds. Canceling the job package. ", True, True)
                                cMELRADEX.cMELRADEXLog.DumpWrapTrace()
                                cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob
                            End If
                        Else
                            StatusServiceConnectFailTime = Date.UtcNow
                        End If
                        spiex.EventSeverity = MELRADEXCommon.EventSeverity.Information
                        spiex.AddMessagePrefix(MELRADEX_Msg(MsgId.cMsgExcSendingStatus))
                        cSyncCommon.LogEvent(spiex, .ServiceItem.DisplayName)

                        'Force all status to be sent when service becomes available again
                        OutSched.StatusChanges = PublisherInfo.StatusChangeFlags.All
                    Catch ex As Exception
                        ' Any other exception follows the same 60-second rule and also forces a
                        ' full resend for this subscriber.
                        If StatusServiceConnectFailTime > s_DateZero Then
                            If (Date.UtcNow - StatusServiceConnectFailTime).TotalSeconds >= 60 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Unable to send status for over 60 seconds. Canceling the job package. ", True, True)
                                cMELRADEX.cMELRADEXLog.DumpWrapTrace()
                                cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob
                            End If
                        Else
                            StatusServiceConnectFailTime = Date.UtcNow
                        End If
                        MELRADEX_AssertErrAttach(ex)
                        cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Information, _
                                             MELRADEXCommon.EventCategory.SystemError, _
                                             MELRADEX_Msg(MsgId.cMsgExcSendingStatus), _
                                             s_DateZero, _
                                             "", _
                                             False, _
                                             .ServiceItem.DisplayName)

                        'Force all status to be sent when service becomes available again
                        OutSched.StatusChanges = PublisherInfo.StatusChangeFlags.All
                    End Try
                End With
            End While
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
            ' The mutex is released in Finally, so an error in any step does not block later
            ' sends.
            LastSimplifyMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Stops cProgress.TimerPreview and sends a PingPreviewCmd for g_PreviewJobId through the local
    ''' service. If ExData comes back, the error is logged as a preview alert and the job is
    ''' cancelled, leaving the timer stopped. Otherwise the timer is restarted for the next ping.
    ''' </summary>
    Private Sub PingPreview()
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.PingPreview")
            cProgress.TimerPreview.StopTimer()
            Dim PingRequest As New CommandRequest
            PingRequest.CommandType = CommandRequest.CommandTypes.PingPreviewCmd
            PingRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
            PingRequest.JobId = g_PreviewJobId
            PingRequest.RelationId = 0
            ServiceSet.LocalServiceItem.StatusSendCommand(PingRequest)
            If Not PingRequest.ExData Is Nothing Then
                Dim spiex As DorleTra.MELRADEXException = PingRequest.ExData.CreateMELRADEXException(cMELRADEX)
                spiex.AddMessagePrefix(MELRADEX_Msg(MsgId.cMsgExcPingingPreview))
                cSyncCommon.LogEvent(spiex, "", "", False, 0, 0, -1, -1, -1, 0, "", MFTEnums.AlertFilter_FilterTypes.Preview)
                cSyncWatch.CancelJob(SyncCommon.SyncStsTypes.CancelJob)
            Else
                cProgress.TimerPreview.StartTimer()
            End If
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' Flags Statistics only when the count actually changed.
    ''' </summary>
    Friend Sub UpdateQueuedFolderScans(ByVal QueuedFolderScans As Integer)
        SyncLock m_LockStatus
            If m_CurrentStatus.JobStatistics.QueuedFolderScans <> QueuedFolderScans Then
                m_CurrentStatus.JobStatistics.QueuedFolderScans = QueuedFolderScans
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Refreshes retry figures from the Queue table. Each query run sets
    ''' JobSet.NumQueuedMustProcess; with a detailed-status subscriber it also updates the
    ''' retry-count statistic and the QueuedForRetry text lines for up to 20 of the soonest entries.
    ''' Queries run only in CheckServices status or for detailed subscribers, under the LockTables
    ''' mutex, and are throttled by a ten-second gate and a five-second gate.
    ''' </summary>
    Friend Sub ComputeNumQueuedForRetry()
        ' Static per instance: the earliest time at which the ten-second gate lets a check be
        ' forced again.
        Static JobQueuedRetryCheckTime As Date = s_DateZero
        'Wait 10 seconds between these time consuming checks
        If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CheckServices AndAlso Date.UtcNow > JobQueuedRetryCheckTime Then
            ' In CheckServices status the five-second gate is opened and a count is forced, at
            ' most once every ten seconds.
            m_NextAllowedRetryCountCheck = Date.UtcNow
            NeedRetryCounts = True
            JobQueuedRetryCheckTime = Date.UtcNow.AddSeconds(10)
        End If

        Dim GNeedDetailedStatus As Boolean
        SyncLock m_LockStatus
            ' Detailed subscribers get the same ten-second forcing while a retry list exists.
            If m_NeedDetailedStatus AndAlso m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso Date.UtcNow > JobQueuedRetryCheckTime Then
                m_NextAllowedRetryCountCheck = Date.UtcNow
                NeedRetryCounts = True
                JobQueuedRetryCheckTime = Date.UtcNow.AddSeconds(10)
            End If
            GNeedDetailedStatus = m_NeedDetailedStatus
            ' A detailed subscriber keeps NeedRetryCounts set on every call.
            NeedRetryCounts = NeedRetryCounts OrElse GNeedDetailedStatus
        End SyncLock
        If Not NeedRetryCounts Then Exit Sub
        'Update Queued for Retry Count to queued Information once per second.
        'However only update the detailed information if it is needed.
        'When detail information is needed make sure it is first computed once per second, then update the information at longer intervals.
        If GNeedDetailedStatus OrElse cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CheckServices Then
            ' Outside CheckServices the five-second gate still applies; NeedRetryCounts stays set
            ' so the skipped work is done on a later call.
            If cSyncCommon.SyncStatus <> SyncCommon.SyncStsTypes.CheckServices AndAlso
                    Date.UtcNow < m_NextAllowedRetryCountCheck Then
                NeedRetryCounts = True
                Exit Sub
            End If
            ' Nothing is queried without relation ids, since every query filters on
            ' RelationIdList.
            If cSyncWatch IsNot Nothing AndAlso Len(cSyncWatch.RelationIdList) <> 0 Then
                Dim StkLvl As Integer
                Try
                    StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.ComputeNumQueuedForRetry")
                    ' LockTables is held across all queries and released in Finally, which also
                    ' covers the Exit Sub paths inside the Try.
                    cSyncCommon.LockTables.WaitOne()
                    NeedRetryCounts = False    'clear for next time.
                    'get first time we expect journal to reach.
                    Dim CompareTime As Date
                    ' Default horizon: entries due within the next hour count as must-process.
                    CompareTime = Date.UtcNow.AddHours(1)

                    'Load the retrycount with the most minimum count of times we know we must
                    Dim Cmd As Object = Nothing
                    Cmd = Nothing
                    cAdoNet.ExecuteCmd("Select Min(QRunTime) From Queue WHERE RelationId in (" & _
                                       cSyncWatch.RelationIdList & ") ", , , , , Cmd, True)
                    ' The earliest QRunTime of these relations replaces DBQueueLowDate only when
                    ' it differs; a DBNull result from an empty set leaves the date unchanged.
                    If Cmd IsNot Nothing AndAlso Not IsDBNull(Cmd) Then
                        Dim LowestRunTime As Date
                        LowestRunTime = CDate(Cmd)
                        If LowestRunTime <> cSyncWatch.DBQueueLowDate Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DBQueueLowDate updated from query from {0} to {1} (local times). ", cSyncWatch.DBQueueLowDate.ToLocalTime, LowestRunTime.ToLocalTime), True, True)
                            cSyncWatch.DBQueueLowDate = LowestRunTime
                        End If
                    End If

                    'Save time that we let the first bound expire
                    If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CheckServices Then
                        ' Static per instance, remembering which job item StartRetryTime was
                        ' computed for.
                        Static SavedJobItem As JobItem = Nothing
                        Static StartRetryTime As Date
                        'Save a start of retry time if we haven't or that retry candidate has ended.
                        If (CurJobItem IsNot SavedJobItem) OrElse cSyncWatch.DBQueueLowDate <= Date.UtcNow Then
                            'Calculate first expected retry attempt for this job item
                            SavedJobItem = CurJobItem
                            ' The retry start is RetryFileWait seconds ahead, capped at five
                            ' minutes; a 600-second wait, for example, gives now plus 300 seconds.
                            ' It is recomputed when the job item changes or when DBQueueLowDate
                            ' has passed.
                            StartRetryTime = Date.UtcNow.AddSeconds(CurJobItem.RetryFileWait)
                            If StartRetryTime > Date.UtcNow.AddMinutes(5) Then StartRetryTime = Date.UtcNow.AddMinutes(5)
                        End If

                        'Force update timer to be after the latest of 1 second after the latest journal event queued to the TaskQueueManager 
                        'and when the first retried event is expected to run.
                        CompareTime = cQueueMgr.LatestJrnlEventQueueTime.AddSeconds(1)
                        ' The horizon becomes the later of one second after the latest queued
                        ' journal event and StartRetryTime. Example: a latest event at 10:00:00
                        ' and a retry start at 10:02:00 give 10:02:00.
                        If StartRetryTime > CompareTime Then CompareTime = StartRetryTime
                    End If

                    'Wait 5 seconds for the time that we allow for us to query SQL again.
                    m_NextAllowedRetryCountCheck = Date.UtcNow.AddSeconds(5)

                    ' This base count query is reused below with extra conditions.
                    Dim Sqlcmd As String = "Select Count(*) From Queue WHERE RelationId in (" & _
                            cSyncWatch.RelationIdList & ") "
                    ' Counts entries due before the horizon; a Nothing result counts as zero.
                    cAdoNet.ExecuteCmd(Sqlcmd & " and QRunTime < " & cAdoNet.SQLDateTime(CompareTime), , , , , Cmd, True)
                    If Cmd IsNot Nothing Then
                        JobSet.NumQueuedMustProcess = CInt(Cmd)
                    Else
                        JobSet.NumQueuedMustProcess = 0
                    End If
                    'Check for Journal events queued past the Latest but with a run time 1 hour later.
                    'Check in memory queue for runtime as keeping the queued count up to date with SQL during heavy work is slow.
                    Dim QueueTime As Date
                    ' If the table shows nothing due, but the in-memory journal queue has work
                    ' that is due by the horizon, or DBQueueLowDate has passed,
                    ' NumQueuedMustProcess is set to 1.
                    If JobSet.NumQueuedMustProcess = 0 AndAlso cQueueMgr.JrnlWorkQueueCount(QueueTime) > 0 Then
                        If QueueTime <= CompareTime OrElse cSyncWatch.DBQueueLowDate <= Date.UtcNow Then
                            JobSet.NumQueuedMustProcess = 1
                        End If
                    End If

                    'Just set the Queued for Retry
                    'Update the value only if changed.
                    If Not GNeedDetailedStatus Then
                        ' Without detailed subscribers only the must-process count is kept, and a
                        ' previously published retry list is emptied once.
                        SyncLock m_LockStatus
                            If m_CurrentStatus.QueuedForRetry IsNot Nothing AndAlso
                                    m_CurrentStatus.QueuedForRetry.Length <> 0 Then
                                m_CurrentStatus.QueuedForRetry = {}
                                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Retries
                            End If
                        End SyncLock
                        Exit Sub
                    End If

                    'Compute Detailed Statistics
                    cAdoNet.ExecuteCmd(Sqlcmd, , , , , Cmd, True)
                    ' NumQueued is the total for these relations and feeds the log line below.
                    Dim NumQueued As Integer
                    If Cmd IsNot Nothing Then
                        NumQueued = CInt(Cmd)
                    Else
                        NumQueued = 0
                    End If
                    'Get the Number of File or Open Retries ( exclude EventType or Flags that indicate this is a SureSync desired attempt.)
                    cAdoNet.ExecuteCmd(Sqlcmd & "and EventType <> " & CInt(MELRADEXCommon.EventCategory.QueuedFileCopyLocked) _
                                       & " and Flags <> " & CInt(FileTaskRequest.RequestFlags.SSFileUpdate) & " ", , , , , Cmd, True)
                    ' The retry count leaves out the locked-copy event type and entries whose
                    ' Flags equal SSFileUpdate; a change flags Statistics.
                    If Cmd IsNot Nothing Then
                        JobSet.NumFileRetriesQueued = CInt(Cmd)
                    Else
                        JobSet.NumFileRetriesQueued = 0
                    End If
                    SyncLock m_LockStatus
                        If JobSet.NumFileRetriesQueued <> m_CurrentStatus.JobStatistics.NumQueuedForRetry Then
                            m_CurrentStatus.JobStatistics.NumQueuedForRetry = JobSet.NumFileRetriesQueued
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Statistics
                        End If
                    End SyncLock
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumFileRetriesQueued={0:n0}, NumQueuedMustProcess={1:n0}, TotalQueueItems={2:n0}", JobSet.NumFileRetriesQueued, JobSet.NumQueuedMustProcess, NumQueued), True, True)

                    'We only need the first X# of the soonest entries to display which will be the ones that expired the soonest.
                    Dim UseTable As SyncDBLib.DBTables.QueueDataTable = Nothing
                    ' The display list takes the 20 soonest entries by QRunTime, leaving out
                    ' SSFileUpdate entries, and is fetched only when retries were counted.
                    If JobSet.NumFileRetriesQueued > 0 Then
                        Sqlcmd = "Select top 20 * From Queue WHERE RelationId in (" & cSyncWatch.RelationIdList & _
                            ") and Flags <> " & CInt(FileTaskRequest.RequestFlags.SSFileUpdate) & " "
                        Sqlcmd &= " Order by QRunTime "
                        UseTable = New SyncDBLib.DBTables.QueueDataTable
                        Try
                            'Allow the longer character length temporarily
                            If cAdoNet.IsSqlServer Then UseTable.Columns("QItemSubPath").MaxLength = 400
                            ' Constraints are cleared before filling. On a fill error the
                            ' exception is attached and the rows read so far are logged.
                            UseTable.Constraints.Clear()
                            cAdoNet.FillDataTable(Sqlcmd, , , , , , , UseTable)
                        Catch ex As Exception
                            MELRADEX_AssertErrAttach(ex)
                            cMELRADEX.cMELRADEXLog.InsertMsg("QueryResult:" & MELRADEXAdoNet.DisplayTableRows(UseTable, True), True, True)
                        End Try
                    End If

                    'Fetch Queued for Retry info as a text array if there is a change
                    SyncLock m_LockStatus
                        ' With no rows, the list is emptied only when the retry statistic is also
                        ' zero; in every case the method returns here.
                        If UseTable Is Nothing OrElse UseTable.Rows.Count = 0 Then
                            If Not m_CurrentStatus.QueuedForRetry Is Nothing AndAlso
                                    m_CurrentStatus.JobStatistics.NumQueuedForRetry = 0 Then
                                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Retries
                                m_CurrentStatus.QueuedForRetry = {}
                            End If
                            Exit Sub
                        End If
                        Dim RetryLines As New List(Of String)
                        For Each QueueRow As SyncDBLib.DBTables.QueueRow In UseTable.Rows
                            With QueueRow
                                If RetryLines.Count > 30 Then Exit For
                                'Get test string
                                Dim SubPath As String = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
                                ' Entries whose joined sub-path ends in the queue manager's temp
                                ' folder are not shown.
                                If Not SubPath.EndsWith(cQueueMgr.SureSyncTempFolder) Then
                                    Dim RelIdx As Integer = JobSet.FindRelIndexFromId(.RelationId)
                                    Dim S As New System.Text.StringBuilder(1024)
                                    S.Append(" "c)
                                    ' The relation name prefixes a line only when the job has more
                                    ' than one relation. A positive RootIdx with a known relation
                                    ' adds the root's service display name and path before the
                                    ' sub-path.
                                    If RelIdx >= 0 AndAlso JobSet.Count > 1 Then
                                        S.AppendFormat("({0}) ", JobSet(RelIdx, False).Name)
                                    End If
                                    If .RootIdx > 0 AndAlso RelIdx >= 0 Then
                                        Dim LRoot As RootPathItem = JobSet(RelIdx, False).Roots(.RootIdx)
                                        S.Append(LRoot.ComService.DisplayName(True))
                                        S.Append(LRoot.Path & SubPath)
                                    Else
                                        S.Append(SubPath)
                                    End If
                                    S.Append(" "c)
                                    ' Due-time text: more than 24 hours ahead gets the
                                    ' no-scheduled-time message, more than 5 seconds ahead gets
                                    ' the scheduled-in text, and anything else gets none. Example:
                                    ' due in 90 seconds shows the scheduled-in text with that
                                    ' span; overdue by 10 seconds shows nothing.
                                    Dim RunTimeDiff As TimeSpan = .QRunTime - Date.UtcNow
                                    If RunTimeDiff.TotalHours > 24 Then
                                        S.Append(MELRADEX_Msg(MsgId.cMsgRetryNoScheduledTime))
                                    ElseIf RunTimeDiff.TotalSeconds > 5 Then
                                        S.AppendFormat(MELRADEX_Msg(MsgId.cMsgRetryScheduledInN), cMELRADEX.MELRADEX_TimeSpanDisplay(RunTimeDiff))
                                    End If
                                    S.Append(DescribeRetry(QueueRow))
                                    RetryLines.Add(S.ToString)
                                End If
                            End With
                        Next
                        ' The list is republished when its length changed or when any line
                        ' differs; the line-by-line comparison is skipped when Retries is already
                        ' flagged.
                        If (m_CurrentStatus.QueuedForRetry Is Nothing AndAlso RetryLines.Count > 0) OrElse
                                (Not m_CurrentStatus.QueuedForRetry Is Nothing AndAlso
                                RetryLines.Count <> m_CurrentStatus.QueuedForRetry.Length) Then
                            m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Retries
                        Else
                            'See if there is any change
                            If (m_CurrentStatus.StatusChange And PublisherInfo.StatusChangeFlags.Retries) = 0 AndAlso
                                       RetryLines.Count > 0 Then
                                For i As Integer = 0 To UBound(m_CurrentStatus.QueuedForRetry)
                                    If m_CurrentStatus.QueuedForRetry(i) <> RetryLines(i) Then
                                        m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Retries
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        ' The new lines replace QueuedForRetry only when Retries is flagged,
                        ' whether by this call or by an earlier one not yet sent.
                        If (m_CurrentStatus.StatusChange And PublisherInfo.StatusChangeFlags.Retries) <> 0 Then
                            m_CurrentStatus.QueuedForRetry = RetryLines.ToArray
                        End If
                    End SyncLock
                Catch ex As Exception
                    cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Exclamation)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(StkLvl)
                    cSyncCommon.LockTables.ReleaseMutex()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the trailing text of one retry line. First comes a retry count: open retries take
    ''' precedence over file retries, and each has its own singular and plural message, so
    ''' OpenRetries 3 with FileRetries 2 yields only the open-retry text for 3. Then comes an event
    ''' description. Event type 0 is described only for a folder-scan sub-path when a bit of
    ''' &amp;HFF0000 is set in Flags. Listed event categories get their own message, and any other
    ''' shows its enum name followed by ". ".
    ''' </summary>
    Friend Function DescribeRetry(ByVal QueueRow As SyncDBLib.DBTables.QueueRow) As String
        Dim AddText As New System.Text.StringBuilder(1024)
        With QueueRow
            If .OpenRetries > 0 Then
                If .OpenRetries = 1 Then
                    AddText.Append(MELRADEX_Msg(MsgId.cMsgRetyIn1Open))
                Else
                    AddText.AppendFormat(MELRADEX_Msg(MsgId.cMsgRetyInNOpen), .OpenRetries)
                End If
            ElseIf .FileRetries > 0 Then
                If .FileRetries = 1 Then
                    AddText.Append(MELRADEX_Msg(MsgId.cMsgRetyIn1File))
                Else
                    AddText.AppendFormat(MELRADEX_Msg(MsgId.cMsgRetyInNN), .FileRetries)
                End If
            End If
            If .EventType <> 0 OrElse (.Flags And &HFF0000) <> 0 Then
                'Unless already defined, describe the event
                If .EventType = 0 Then
                    Dim SubPath As String = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
                    If SubPath.EndsWith("*") OrElse SubPath.EndsWith("\.") Then 'The item scan of a folder
                        'Add Scan type
                        AddText.Append(MELRADEX_Msg(MsgId.cMsgScanTypeIs))
                        AddText.Append(cSyncWatch.DisplayScanReason(CType(.Flags, FileTaskRequest.RequestFlags)))
                    End If
                Else
                    Select Case CType(.EventType, MELRADEXCommon.EventCategory)
                        Case MELRADEXCommon.EventCategory.RootPathLocked
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingAccess))
                        Case MELRADEXCommon.EventCategory.FailureToPerformLockAction
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgRetyingRootAccess))
                        Case MELRADEXCommon.EventCategory.FolderScanLost
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingForRescan))
                        Case MELRADEXCommon.EventCategory.FailureToScanFolder
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgRetrytingFolderScan))
                        Case MELRADEXCommon.EventCategory.FailureToSyncFolderScan
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgFolderScaniCompletion))
                        Case MELRADEXCommon.EventCategory.FolderPathAccessDenied
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingForFolderAccess))
                        Case MELRADEXCommon.EventCategory.QueuedFileNotFound
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingForFileCreation))
                        Case MELRADEXCommon.EventCategory.JobRestartWaiting
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingJobRestrart))
                        Case MELRADEXCommon.EventCategory.QueuedFileCopyLocked
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgDetectedLocking))
                        Case MELRADEXCommon.EventCategory.FileLockRetryWaiting
                            AddText.Append(MELRADEX_Msg(MsgId.cMsgWaitingForLockRelease))
                        Case Else
                            AddText.Append(CType(.EventType, MELRADEXCommon.EventCategory).ToString())
                            AddText.Append(". ")
                    End Select
                End If
            End If
        End With
        Return AddText.ToString
    End Function

    ''' <summary>
    ''' Values stored in a timer's EventType; StatusTimer_Elapsed acts on SendStatus and
    ''' PingPreview.
    ''' </summary>
    Public Enum EnumTimers As Integer
        SendStatus = 1
        PingPreview = 2
        SyncWatch = 3
    End Enum

    'Tests later schedulers to see if they are attempting to Monitor the real scheduler when called a second time
    Friend Sub ConnectToSchedulerServers(Optional ByVal ForceAttempt As Boolean = False)
        ' Static per instance: before this time an unforced call does nothing; each attempt pushes
        ' it one hour ahead.
        Static LastAttemptTime As Date = s_DateZero

        Dim StkLvl As Integer
        'Only allow an attempt to connect to the scheduler status service if a run is in progress.
        If TerminateProg OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
        'Only try once an hour or when forced.
        If LastAttemptTime < Date.UtcNow OrElse ForceAttempt Then
            Try
                StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.ConnectToSchedulerServers")
                ' The hour is counted from the start of the attempt, so a failing attempt is not
                ' retried sooner unless forced.
                LastAttemptTime = Date.UtcNow.AddHours(1)
                Dim SchedList As List(Of SchedulerServer) = Nothing
                SyncLock m_LockStatus
                    ' A server with a scheduler becomes a subscriber when its SchedBusyProcessId
                    ' is non-zero, or always in the first tested ProductCategory. Entries are
                    ' matched by reference, so this loop adds each service at most once.
                    For Each LSR As QuaroTo.MELRADEXServerItem In ServerSet.Servers
                        If LSR.HasScheduler Then
                            If LSR.SchedBusyProcessId <> 0 OrElse cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncStation Then
                                'Only add if not already added
                                Dim Found As Boolean = False
                                For Each SchedSvr As SchedulerServer In m_SchedulerServers
                                    If Object.ReferenceEquals(SchedSvr.ServiceItem, LSR.ComService) Then
                                        Found = True
                                        Exit For
                                    End If
                                Next
                                If Not Found Then
                                    Dim OutSched As New SchedulerServer
                                    OutSched.ServiceItem = LSR.ComService
                                    m_SchedulerServers.Add(OutSched)
                                End If
                            End If
                        End If
                    Next
                    ' When no subscriber exists outside that category, the local service is added,
                    ' giving status at least one destination.
                    If m_SchedulerServers.Count = 0 AndAlso cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.SureSyncStation Then
                        'Always add the LocalServerItem with no subscription
                        Dim OutSched As New SchedulerServer
                        OutSched.ServiceItem = ServiceSet.LocalServiceItem
                        m_SchedulerServers.Add(OutSched)
                    End If
                    ' Subscription calls run on a copy of the list outside the lock, since they
                    ' reach other services.
                    SchedList = New List(Of SchedulerServer)(m_SchedulerServers)
                End SyncLock
                Dim LocalSchedSvcDCOM As ComServiceItem = Nothing
                For Each SchedSvr As SchedulerServer In SchedList
                    'Just perform special call against actual scheduler
                    'Even on the first failed attempt, the next attempt may or may not succeed.
                    With SchedSvr
                        ' SendStatusSubscription returns at once for services already connected or
                        ' still inside their five-minute wait.
                        SendStatusSubscription(SchedSvr)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing Scheduler={0}, StatusConnected={1}", .ServiceItem.DisplayName(), .ServiceItem.StatusConnected), True, True)
                        ' The last connected subscriber in list order ends up in
                        ' LocalSchedSvcDCOM.
                        If .ServiceItem.StatusConnected Then LocalSchedSvcDCOM = .ServiceItem
                        If Object.ReferenceEquals(SchedSvr.ServiceItem, ServiceSet.LocalServiceItem) Then
                            ' LocalSchedulerIsActive follows the connection state of the local
                            ' service's entry.
                            cSyncCommon.LocalSchedulerIsActive = .ServiceItem.StatusConnected
                        End If
                    End With
                Next

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SPI_ProductId={0}, ProductCategory={1}, JobSet IsNot Nothing={2}, RemoteSchedulerAgent IsNot Nothing={3}", cMELRADEX.MELRADEX_ProductId.ToString, cMELRADEX.ProductCategory.ToString, JobSet IsNot Nothing, LocalSchedSvcDCOM IsNot Nothing), True, True)
                ' In the first tested ProductCategory, a connected scheduler becomes the server
                ' log agent.
                If JobSet IsNot Nothing AndAlso cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncStation AndAlso LocalSchedSvcDCOM IsNot Nothing Then
                    cSyncCommon.ServerLogAgent = LocalSchedSvcDCOM
                End If
                ' Re-evaluates the status timer now that subscribers and connections may have
                ' changed.
                CheckIfStatusTimerIsNeeded()
            Catch ex As Exception
                AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
            End Try
            ' The routine stack is popped after the Try, on both the normal path and the
            ' caught-error path.
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when this call newly connects the service. An already connected service,
    ''' one still waiting for NextConnectAttempt, a failed connect and a caught error all give the
    ''' Boolean default, False. On success the subscriber's needs are reset to Information and
    ''' ObjectChanges, and Msgs becomes its only pending change, which SendStatus then widens with
    ''' the current changes.
    ''' </summary>
    Private Function SendStatusSubscription(ByVal SchedServer As SchedulerServer) As Boolean
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.SendStatusSubscription")
            With SchedServer
                If Date.UtcNow < .NextConnectAttempt OrElse .ServiceItem.StatusConnected Then Exit Try
                'Try to connect
                Dim spiEx As DorleTra.MELRADEXException = Nothing
                ' A failed connect is logged as Information and blocks further attempts for five
                ' minutes.
                If Not .ServiceItem.StatusConnectToService(spiEx) Then
                    'Failed, but do not retry until later.
                    .NextConnectAttempt = Date.UtcNow.AddMinutes(5)
                    cMELRADEX.MELRADEX_ErrClear()
                    spiEx.EventSeverity = MELRADEXCommon.EventSeverity.Information
                    cSyncCommon.LogEvent(spiEx, .ServiceItem.DisplayName)
                    Exit Try
                End If
                ' These defaults stay in place until a request for this service reaches
                ' StatusPublisherRequest and replaces StatusNeeds.
                .StatusNeeds.DetailsNeeded = SubscribeRequest.StatusDetailFlags.Information Or SubscribeRequest.StatusDetailFlags.ObjectChanges

                .StatusChanges = PublisherInfo.StatusChangeFlags.Msgs
                Return True
            End With
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, MELRADEX_Msg(MsgId.cMsgExcConectingToAgent), MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Function

    ''' <summary>
    ''' Applies a subscriber's request. It finds the service by ComServiceId, logging and ignoring
    ''' unknown ids, then finds or adds the matching SchedulerServer and stores the request as its
    ''' needs. It then recomputes the three need flags from all subscribers and marks every section
    ''' changed, so the next send carries a full picture. Finally the status timer is started or
    ''' stopped to match.
    ''' </summary>
    Friend Sub StatusPublisherRequest(ByVal StatusNeedChangeInfo As PublisherRequest)
        ' Static per instance, so in Diagnostic run mode only the first request processed gets
        ' Diagnostics added.
        Static DiagnosticsRequested As Boolean

        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.StatusPublisherRequest")
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(StatusNeedChangeInfo.ToString, , True)
            Dim NewSvc As ComServiceItem = Nothing
            If Not ServiceSet.TryGetValue(StatusNeedChangeInfo.ComServiceId, NewSvc) Then
                'error in parameters. Log the error
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find ComServiceItem for Key={0}", StatusNeedChangeInfo.ComServiceId.ToString), , True)
                Exit Sub
            End If
            SyncLock m_LockStatus
                Dim OutSched As SchedulerServer = Nothing
                For Each Outs As SchedulerServer In m_SchedulerServers
                    ' Matched by reference to the ComServiceItem found in ServiceSet.
                    If Outs.ServiceItem IsNot Nothing AndAlso Outs.ServiceItem Is NewSvc Then
                        OutSched = Outs
                        Exit For
                    End If
                Next
                If OutSched Is Nothing Then
                    'If we can add additional scheduler objects, check their Audit trails to determine which one is the real one.
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding new Status Service for Key={0}", StatusNeedChangeInfo.ComServiceId.ToString), , True)
                    OutSched = New SchedulerServer
                    OutSched.ServiceItem = NewSvc
                    m_SchedulerServers.Add(OutSched)
                End If
                OutSched.StatusNeeds = StatusNeedChangeInfo
                If SyncRunMode = SyncCommon.SyncRunModes.Diagnostic AndAlso Not DiagnosticsRequested Then
                    DiagnosticsRequested = True
                    OutSched.StatusNeeds.DetailsNeeded = OutSched.StatusNeeds.DetailsNeeded Or SubscribeRequest.StatusDetailFlags.Diagnostics
                End If
                'Set NeedsXXX flags for any request
                m_NeedDetailedStatus = False
                m_NeedLockStatus = False
                m_NeedAllLockStatus = False
                ' The flags are rebuilt from scratch, so a subscriber that dropped a detail level
                ' stops the extra data collection in SendStatus.
                For Each SchedSvr As SchedulerServer In m_SchedulerServers
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Examining needs for {0}, StatusNeeds={1}.", SchedSvr.ServiceItem.DisplayTraceName, SchedSvr.StatusNeeds.ToString), , True)
                    With SchedSvr.StatusNeeds
                        If (.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Diagnostics) <> 0 Then
                            If Not m_NeedDetailedStatus Then
                                m_NeedDetailedStatus = True
                                ' Only the first Diagnostics subscriber in the loop calls
                                ' RetryCountChanged, which takes m_LockStatus again on the same
                                ' thread, as SyncLock allows, and opens the retry-count gate.
                                RetryCountChanged()
                            End If
                            ' Every Diagnostics subscriber is owed a full lock list on its next
                            ' send.
                            SchedSvr.StatusChanges = SchedSvr.StatusChanges Or PublisherInfo.StatusChangeFlags.FullLockStatus
                        End If
                        If (.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Locks) <> 0 Then
                            m_NeedLockStatus = True
                            If (.DetailsNeeded And SubscribeRequest.StatusDetailFlags.NoDownConverting) <> 0 Then
                                m_NeedAllLockStatus = True
                            End If
                        End If
                    End With
                Next
                'Update all status flags to send now.
                m_CurrentStatus.StatusChange = PublisherInfo.StatusChangeFlags.All
            End SyncLock
            CheckIfStatusTimerIsNeeded()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

#End Region

#Region "Permissions"
    ''' <summary>
    ''' Combines the flags of every group in the comma-separated Groups list, using the group and
    ''' flag arrays captured by StartJob or SaveDBInfo. With no DB info or groups yet, it returns
    ''' NoFullControl. The rules apply in order: an explicit deny reduces the result to
    ''' NoAccessGranted alone; each explicit grant clears its matching No flag; Administrator turns
    ''' the result into AllPermissions. Errors are attached and rethrown.
    ''' </summary>
    Public Function PermissionsGranted(ByVal Groups As String) As PermissionGrantedFlags
        ' Static per instance: the case-insensitive group-to-flags dictionary is built on the
        ' first call that finds DB info and is reused afterwards.
        Static PermissionsKeys As Dictionary(Of String, PermissionGrantedFlags)
        PermissionsGranted = PermissionGrantedFlags.NoData
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.PermissionsGranted")
            SyncLock m_LockStatus
                If m_CurrentStatus.DBConnectInfo Is Nothing OrElse _
                        m_CurrentStatus.DBConnectInfo.PermissionsGroups Is Nothing Then
                    Return PermissionGrantedFlags.NoFullControl
                End If
                If PermissionsKeys Is Nothing Then
                    PermissionsKeys = New Dictionary(Of String, PermissionGrantedFlags)(StringComparer.OrdinalIgnoreCase)
                    With m_CurrentStatus.DBConnectInfo
                        'Load the Securties Table as our dictionary
                        For i As Integer = 0 To UBound(.PermissionsGroups)
                            ' Dictionary.Add throws on a duplicate group name, including names
                            ' that differ only in case, and the Catch rethrows it.
                            PermissionsKeys.Add(.PermissionsGroups(i), .PermissionsGranted(i))
                        Next
                    End With
                End If
            End SyncLock
            ' Names are upper-cased before lookup, and spaces around commas stay part of the name;
            ' unknown groups add nothing. Example: "Ops,Audit", where Ops grants ClearQ and Audit
            ' grants NoClearQ, ends with ClearQ set and NoClearQ cleared.
            Dim Grps() As String = Groups.Split(","c)
            For Each Grp As String In Grps
                Grp = Grp.ToUpperInvariant
                Dim Perm As PermissionGrantedFlags
                If PermissionsKeys.TryGetValue(Grp, Perm) Then
                    'we found a Permissions case or entry
                    PermissionsGranted = PermissionsGranted Or Perm
                End If
            Next
            If (PermissionsGranted And PermissionGrantedFlags.NoAccessGranted) <> 0 Then
                'If explicit deny then nothing is granted.
                PermissionsGranted = PermissionGrantedFlags.NoAccessGranted
            End If

            'Change an explicit ClearQ to remove the NoClearQ option
            If (PermissionsGranted And PermissionGrantedFlags.ClearQ) <> 0 Then
                PermissionsGranted = PermissionsGranted And Not PermissionGrantedFlags.NoClearQ
            End If
            'Change an explict Test Run to remove the NoTestOption
            If (PermissionsGranted And PermissionGrantedFlags.AllowTestRun) <> 0 Then
                PermissionsGranted = PermissionsGranted And Not PermissionGrantedFlags.NoTestOption
            End If
            'Change an explict define relation to remove the NoRelationChange option
            If (PermissionsGranted And PermissionGrantedFlags.DefineRelations) <> 0 Then
                PermissionsGranted = PermissionsGranted And Not PermissionGrantedFlags.NoRelationChange
            End If
            'Change an explicit object change to remove the NoObjectChange option
            If (PermissionsGranted And PermissionGrantedFlags.ModifyObjects) <> 0 Then
                PermissionsGranted = PermissionsGranted And Not PermissionGrantedFlags.NoObjectChange
            End If
            'Change an explicit full control to remove the NoFullControl option
            If (PermissionsGranted And PermissionGrantedFlags.FullControl) <> 0 Then
                PermissionsGranted = PermissionsGranted And Not PermissionGrantedFlags.NoFullControl
            End If
            If (PermissionsGranted And PermissionGrantedFlags.Administrator) <> 0 Then
                'If admin, then everything is granted
                PermissionsGranted = PermissionGrantedFlags.AllPermissions
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Function

#End Region


#Region "Class Collaboration Methods"

    ''' <summary>
    ''' Announces a schedule change: it refreshes subscribers, fills ObjectChange from the schedule
    ''' row, mirrors the new status into JobStatus and sends at once. Status letters map H to
    ''' Disabled, B to Running, D to Idle, M to Missed and R to Queued, and anything else to
    ''' Unknown; ScheduleType 1 selects the group-schedule page type. Errors are reported, not
    ''' rethrown.
    ''' </summary>
    Friend Sub SendRecScheduleChanged(ByVal SchedulesRow As SyncDBLib.DBTables.SchedulesRow)
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.SendRecScheduleChanged")
            'Locate Active Scheduler for this Job
            'Currently only the Local Scheduler is notified.
            cProgress.ConnectToSchedulerServers()
            SyncLock m_LockStatus
                'With Schedule/Relationship set the Object Changed Status Parameter
                With m_CurrentStatus.ObjectChange
                    .Flags = ObjectChange.ObjChangeFlags.StatusChanged
                    .FolderId = DesktopFolderId
                    .JetToken = 0
                    If cAdoNet.IsJet Then
                        ' A new JetToken is issued only on a Jet database; otherwise it stays 0.
                        .JetToken = GetNewTokenID()
                    End If
                    .JobName = JobName
                    Select Case SchedulesRow.Status
                        Case "H"
                            .NewStatus = JobObjectStatus.Disabled
                        Case "B"
                            .NewStatus = JobObjectStatus.Running
                        Case "D"
                            .NewStatus = JobObjectStatus.Idle
                        Case "M"
                            .NewStatus = JobObjectStatus.Missed
                        Case "R"
                            .NewStatus = JobObjectStatus.Queued
                        Case Else
                            .NewStatus = JobObjectStatus.Unknown
                    End Select
                    m_CurrentStatus.JobStatus.JobStatus = .NewStatus
                    .NextExecution = SchedulesRow.NextExecution
                    .PropertyType = PropertyPageTypes.Schedule
                    If SchedulesRow.ScheduleType = 1 Then
                        .PropertyType = PropertyPageTypes.GroupSchedule
                    End If
                    .RelationId = 0
                    .RuleNumber = 0
                    .ScheduleId = SchedulesRow.ScheduleId
                End With

                'Modify the StatusChanges Bytes need to include new values.
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ObjectChange

            End SyncLock

            'Send the new status information
            SendStatus()
        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Information)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub

    ''' <summary>
    ''' Announces a relation change in the same way as the schedule variant. A non-zero
    ''' BusyProcessId shows the relation as Running, otherwise Idle, and bit &amp;H100 in Flags
    ''' switches the page type to TestOptions. Unlike the schedule variant, JobStatus is left
    ''' unchanged and NextExecution is s_DateZero.
    ''' </summary>
    Friend Sub SendRecRelationChanged(ByVal RelationRow As SyncDBLib.DBTables.RelationRootsRow)
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.SendRecRelationChanged")
            'Locate Active Scheduler for this Job
            'Currently only the Local Scheduler is notified.
            cProgress.ConnectToSchedulerServers()
            SyncLock m_LockStatus
                'With Schedule/Relationship set the Object Changed Status Parameter
                With m_CurrentStatus.ObjectChange
                    .Flags = ObjectChange.ObjChangeFlags.StatusChanged
                    .FolderId = DesktopFolderId
                    .JetToken = 0
                    If cAdoNet.IsJet Then
                        .JetToken = GetNewTokenID()
                    End If
                    .JobName = JobName
                    If RelationRow.BusyProcessId <> 0 Then
                        .NewStatus = JobObjectStatus.Running
                    Else
                        .NewStatus = JobObjectStatus.Idle
                    End If
                    .NextExecution = s_DateZero
                    .PropertyType = PropertyPageTypes.Relations
                    If (RelationRow.Flags And &H100) <> 0 Then
                        .PropertyType = PropertyPageTypes.TestOptions
                    End If
                    .RelationId = RelationRow.RelationId
                    .RuleNumber = 0
                    .ScheduleId = 0
                End With
                'Modify the StatusChanges Bytes need to include new values.
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.ObjectChange

            End SyncLock

            'Send the new status information
            SendStatus()
        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Information)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the database identity and connection info, including the permission arrays, and
    ''' copies the database Guid into ObjectChange and JobStatus. Unlike StartJob, the permission
    ''' lookup here always uses RelationId 0. Errors are attached and rethrown.
    ''' </summary>
    Friend Sub SaveDBInfo()
        Dim StkLvl As Integer
        Try
            StkLvl = cMELRADEX.MELRADEX_RoutinePush("Progress.SaveDBInfo")
            SyncLock m_LockStatus
                m_CurrentStatus.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                m_CurrentStatus.DBConnectInfo = New DBConnectInfo
                With m_CurrentStatus.DBConnectInfo
                    .DBGuid = m_CurrentStatus.DBGuid
                    .JetPath = cAdoNet.JetPath
                    .SQLDBName = cAdoNet.SQLDBName
                    .SQLServerName = cAdoNet.SQLServerName
                    .Register1 = cAdoNet.Register1
                    .Register2 = cAdoNet.Register2
                    .SQLFailServer = cAdoNet.SQLFailoverPartner
                    Dim cObjSec As New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, cSyncCommon)
                    Dim RelationId As Integer
                    Dim PermissionsGranted As PermissionGrantedFlags() = Nothing
                    cObjSec.JobPermissions(DesktopFolderId, cSyncCommon.ScheduleId, RelationId, .PermissionsGroups, PermissionsGranted, cSyncDBAccess.Tables.Security)
                    .PermissionsGranted = PermissionsGranted
                End With
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.DBConnectInfo
                m_CurrentStatus.ObjectChange.DBGuid = m_CurrentStatus.DBGuid
                m_CurrentStatus.JobStatus.DBGuid = m_CurrentStatus.DBGuid
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkLvl)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Requests fresh retry figures from the next ComputeNumQueuedForRetry call.
    ''' </summary>
    Friend Sub RetryCountChanged()
        NeedRetryCounts = True
        SyncLock m_LockStatus
            'defeat the quick 5 second allowed query on retry count if detailed counts are needed
            If m_NeedDetailedStatus Then m_NextAllowedRetryCountCheck = s_DateZero
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds the offline-root text from every invalid root of every relation, walking JobSet and
    ''' Roots from index 1. When the text changed, the old suffix is cut from the end of Messages
    ''' and the new full suffix is appended, so the base message survives. Example: "Scanning" plus
    ''' old suffix X becomes "Scanning" plus the new suffix, which is empty once all roots are valid
    ''' again and no other suffix part applies.
    ''' </summary>
    Friend Sub BuildOfflinePathsMsg()
        Dim SaveOfflinePathsMsg As String
        Dim SaveStatusMsg As String
        SyncLock m_LockStatus
            SaveOfflinePathsMsg = _OfflinePathsMsg
            ' The full suffix as it stood before the rebuild is kept, so it can be recognised and
            ' stripped from Messages.
            SaveStatusMsg = OfflinePathsMsg
            _OfflinePathsMsg = ""
            For i As Integer = 1 To JobSet.Count
                If JobSet(i, False) IsNot Nothing AndAlso JobSet(i, False).Roots IsNot Nothing Then
                    For k As Integer = 1 To JobSet(i, False).Roots.Count
                        If JobSet(i, False).Roots(k) IsNot Nothing Then
                            With JobSet(i, False).Roots(k)
                                If Not .IsValid Then
                                    If Len(_OfflinePathsMsg) = 0 Then
                                        ' The first invalid root brings the heading line; later
                                        ' ones add only their service name and path.
                                        _OfflinePathsMsg = vbCrLf & MELRADEX_Msg(MsgId.cMsgOfflineRootPaths) & .ComService.DisplayName(True) & .Path
                                    Else
                                        _OfflinePathsMsg &= vbCrLf & .ComService.DisplayName(True) & .Path
                                    End If
                                End If
                            End With
                        End If
                    Next
                End If
            Next
            If _OfflinePathsMsg <> SaveOfflinePathsMsg Then
                m_CurrentStatus.StatusChange = m_CurrentStatus.StatusChange Or PublisherInfo.StatusChangeFlags.Msgs
                ' If Messages no longer ends with the old suffix, nothing is cut and the new
                ' suffix is appended to the whole text.
                If Len(SaveStatusMsg) > 0 AndAlso m_CurrentStatus.Messages.EndsWith(SaveStatusMsg) Then
                    m_CurrentStatus.Messages = m_CurrentStatus.Messages.Substring(0, Len(m_CurrentStatus.Messages) - Len(SaveStatusMsg))
                End If
                m_CurrentStatus.Messages &= OfflinePathsMsg
            End If
        End SyncLock
    End Sub
End Class
