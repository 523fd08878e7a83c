Imports System.Runtime.InteropServices
Imports System.Threading
Imports DorleTra
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec

''' <summary>
''' The locks of the files that the jobs of the journal service track (RequestFlags.KernelMode):
''' a file changed and not yet closed is locked and reported to its job (FileOpened); the close,
''' found in the journal or by the job's close tests, ends the lock and is reported (FileClosed).
''' The locks of the job's other agents come in through ExchangeLockLists. This build loads no
''' file locking driver: opens are not blocked and the driver's trace is not there.
''' </summary>
Friend Class LockManager
    Implements IDisposable

    Private Const ModuleName As String = "LockManager"

    ''' <summary>The locks and lock events of one job.</summary>
    Private Class JobLocks
        Friend Job As Job
        ''' <summary>The open files of this agent, by their path on the volume (C:\DATA\A.TXT).</summary>
        Friend Locks As New Dictionary(Of String, LockStatus)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The locks of the job's other agents, by LockId.</summary>
        Friend OtherLocks As New Dictionary(Of Guid, LockStatus)
        ''' <summary>Lock events not yet sent to the job.</summary>
        Friend Pending As New List(Of LockStatus)
        Friend LockRecordsProcessed As Int64
        Friend LocksCreated As Int64
        Friend LockBlockedOpens As Int64
    End Class

    Private Shared m_Instance As LockManager
    Private Shared ReadOnly m_InstanceLock As New Object
    Private ReadOnly m_Jobs As New Dictionary(Of Guid, JobLocks)
    Private ReadOnly m_Lock As New Object
    Private m_ActiveLockTests As Int32

    Friend Shared ReadOnly Property LockManagerInstance As LockManager
        Get
            SyncLock m_InstanceLock
                If m_Instance Is Nothing Then m_Instance = New LockManager
                Return m_Instance
            End SyncLock
        End Get
    End Property

    ''' <summary>The version of the file locking driver; empty, since this build loads none.</summary>
    Friend Shared ReadOnly Property LockDriverVersion As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Enables a privilege of this process, such as SeBackupPrivilege; False when it can't be.</summary>
    Friend Shared Function EnablePrivilege(ByVal PrivilegeName As String) As Boolean
        Dim Token As IntPtr = IntPtr.Zero
        Try
            If Not OpenProcessToken(GetCurrentProcess, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, Token) Then Return False
            Dim State As New TOKEN_PRIVILEGES With {.PrivilegeCount = 1, .Attributes = SE_PRIVILEGE_ENABLED}
            If Not LookupPrivilegeValue(Nothing, PrivilegeName, State.TheLuid) Then Return False
            If Not AdjustTokenPrivileges(Token, False, State, 0, IntPtr.Zero, IntPtr.Zero) Then Return False
            ' ERROR_NOT_ALL_ASSIGNED when the account does not hold the privilege.
            Return Marshal.GetLastWin32Error = APIErrors.ERROR_SUCCESS
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Return False
        Finally
            If Token <> IntPtr.Zero Then CloseHandle(Token)
        End Try
    End Function

    Private Function GetJobLocks(ByVal JobKey As Guid) As JobLocks
        Dim Entry As JobLocks = Nothing
        If Not m_Jobs.TryGetValue(JobKey, Entry) Then
            Entry = New JobLocks
            m_Jobs.Add(JobKey, Entry)
        End If
        Return Entry
    End Function

#Region "Statistics"
    ''' <summary>The lock records processed for the job: journal records and locks of lock lists.</summary>
    Default Friend ReadOnly Property Item(ByVal JobKey As Guid) As Int64
        Get
            SyncLock m_Lock
                Return GetJobLocks(JobKey).LockRecordsProcessed
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property LocksCreated(ByVal JobKey As Guid) As Int64
        Get
            SyncLock m_Lock
                Return GetJobLocks(JobKey).LocksCreated
            End SyncLock
        End Get
    End Property

    ''' <summary>Opens the locking driver refused for the job; none without a driver.</summary>
    Friend ReadOnly Property LockBlockedOpens(ByVal JobKey As Guid) As Int64
        Get
            SyncLock m_Lock
                Return GetJobLocks(JobKey).LockBlockedOpens
            End SyncLock
        End Get
    End Property
#End Region

#Region "Jobs, volumes and roots"
    Friend Sub InitializeLockingVolume(ByVal Job As Job, ByVal Volume As Volume)
        SyncLock m_Lock
            GetJobLocks(Job.JobKey).Job = Job
        End SyncLock
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Locking of JobKey={0} on Volume={1}, without a locking driver", Job.JobKey, Volume.DriveLetter), True, True)
    End Sub

    Friend Sub LockingStartRoot(ByVal Root As RootPath, ByRef UNCLockingInitialized As Boolean)
        SyncLock m_Lock
            GetJobLocks(Root.Job.JobKey).Job = Root.Job
        End SyncLock
    End Sub

    ''' <summary>The root's locks end: the job is told they no longer hold (ComputerName empty).</summary>
    Friend Sub LockingStopRoot(ByVal Root As RootPath)
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(Root.Job.JobKey)
            For Each Lock As LockStatus In Entry.Locks.Values.ToList
                If Lock.VolumeId = 0 AndAlso Lock.RelationId = Root.Request.RelationId AndAlso Lock.RootIndex = Root.Request.RootIndex _
                        OrElse Lock.VolumeId <> 0 AndAlso Lock.VolumeId = Root.Request.VolumeId Then
                    Entry.Locks.Remove(KeyOfLock(Entry, Lock))
                    Lock.ComputerName = ""
                    Lock.LockOwner = ""
                    Lock.Flags = LockStatus.LockStatus_Flags.FileOpened Or LockStatus.LockStatus_Flags.Delete
                    Entry.Pending.Add(Lock)
                End If
            Next
        End SyncLock
    End Sub

    Friend Sub LockingEndJob(ByVal Job As Job)
        SyncLock m_Lock
            m_Jobs.Remove(Job.JobKey)
        End SyncLock
    End Sub

    Private Function KeyOfLock(ByVal Entry As JobLocks, ByVal Lock As LockStatus) As String
        For Each Pair As KeyValuePair(Of String, LockStatus) In Entry.Locks
            If Pair.Value Is Lock Then Return Pair.Key
        Next
        Return ""
    End Function
#End Region

#Region "Journal records"
    Private Shared Function PathOfEvent(ByVal Root As RootPath, ByVal MonEvent As MonitorEvent) As String
        Return Root.RootVolume.DriveLetter & ":" & MonEvent.Subfolder & MonEvent.FileName
    End Function

    ''' <summary>
    ''' Whether the file of the record is open: it is when it holds a lock, or when the record
    ''' changes it without closing it; then, unless TrackLock is False, it gets a lock that the job
    ''' is told of.
    ''' </summary>
    Friend Function IsLocked(ByVal Root As RootPath, ByVal MonEvent As MonitorEvent, ByVal TrackLock As Boolean) As Boolean
        Dim Path As String = PathOfEvent(Root, MonEvent)
        Dim Lock As LockStatus
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(Root.Job.JobKey)
            Entry.LockRecordsProcessed += 1
            If Entry.Locks.ContainsKey(Path) Then Return True
            If (MonEvent.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.CLOSE) <> 0 OrElse Not TrackLock Then Return False

            Lock = New LockStatus With {.LockId = Guid.NewGuid, .JobKey = Root.Job.JobKey, .RelationId = Root.Request.RelationId,
                .RootIndex = Root.Request.RootIndex, .VolumeId = Root.Request.VolumeId,
                .Folder = Root.RootVolume.DriveLetter & ":" & MonEvent.Subfolder, .FileName = MonEvent.FileName,
                .ComputerName = MachineName.LocalMachine.ComputerName, .LockingServiceSID = MachineName.LocalMachine.ComputerNameUpper,
                .LockOwner = MonEvent.AccessedBy, .LockStartTime = DateTime.UtcNow, .NextLockTestTime = DateTime.UtcNow.AddSeconds(2),
                .Flags = LockStatus.LockStatus_Flags.FileOpened}
            Entry.Locks.Add(Path, Lock)
            Entry.LocksCreated += 1
        End SyncLock
        ' The rule of the lock, and its folder relative to the root.
        Root.Job.LockingCheckRules(Lock)
        QueueLockEventToSend(Root.Job.JobKey, CloneLock(Lock))
        Return True
    End Function

    ''' <summary>
    ''' A record that closes (or renames) a locked file: a close ends the lock and the job is told
    ''' (FileClosed). Returns whether the file was locked.
    ''' </summary>
    Friend Function LockingProcessCloseJrnlEntry(ByVal MonEvent As MonitorEvent, ByVal Root As RootPath) As Boolean
        If (MonEvent.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.CLOSE) = 0 Then
            SyncLock m_Lock
                Return GetJobLocks(Root.Job.JobKey).Locks.ContainsKey(PathOfEvent(Root, MonEvent))
            End SyncLock
        End If
        Return EndLock(Root, PathOfEvent(Root, MonEvent), False)
    End Function

    ''' <summary>A record that deletes a locked file: the lock ends and the job is told the file is gone.</summary>
    Friend Function ReleaseLock(ByVal Root As RootPath, ByVal MonEvent As MonitorEvent) As Boolean
        Return EndLock(Root, PathOfEvent(Root, MonEvent), True)
    End Function

    Private Function EndLock(ByVal Root As RootPath, ByVal Path As String, ByVal Deleted As Boolean) As Boolean
        Dim Lock As LockStatus = Nothing
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(Root.Job.JobKey)
            Entry.LockRecordsProcessed += 1
            If Not Entry.Locks.TryGetValue(Path, Lock) Then Return False
            Entry.Locks.Remove(Path)
        End SyncLock
        Dim Closed As LockStatus = CloneLock(Lock)
        Closed.Flags = LockStatus.LockStatus_Flags.FileClosed
        ' Without ReturnLocks every closed file is reported as deleted, as TestIfFileIsClosed does.
        If Deleted OrElse Not Root.Job.ReturnLocks Then
            Closed.Flags = Closed.Flags Or LockStatus.LockStatus_Flags.FileDeleted
            Closed.LockOwner = ""
            Closed.ComputerName = ""
        End If
        QueueLockEventToSend(Root.Job.JobKey, Closed)
        Return True
    End Function

    ''' <summary>A folder was created and closed: the locks of the files in it are tested for their close at once.</summary>
    Friend Sub UpdateFolderLock(ByVal Root As RootPath, ByVal MonEvent As MonitorEvent)
        Dim Folder As String = PathOfEvent(Root, MonEvent) & "\"
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(Root.Job.JobKey)
            Entry.LockRecordsProcessed += 1
            For Each Pair As KeyValuePair(Of String, LockStatus) In Entry.Locks
                If Pair.Key.StartsWith(Folder, StringComparison.OrdinalIgnoreCase) Then Pair.Value.NextLockTestTime = DateTime.UtcNow
            Next
        End SyncLock
    End Sub

    ''' <summary>The user who has the file open through a share of this server, or "".</summary>
    Friend Function GetFileAlteredBy(ByVal Path As String) As String
        Dim Buffer As IntPtr = IntPtr.Zero
        Dim Read As Int32
        Dim Total As Int32
        Try
            If NetFileEnum(Nothing, Path, Nothing, 3, Buffer, -1, Read, Total, IntPtr.Zero) <> 0 OrElse Read = 0 Then Return ""
            Return CType(Marshal.PtrToStructure(Buffer, GetType(FILE_INFO_3)), FILE_INFO_3).fi3_username
        Finally
            If Buffer <> IntPtr.Zero Then NetApiBufferFree(Buffer)
        End Try
    End Function
#End Region

#Region "Close tests"
    ''' <summary>
    ''' The earliest time a lock of the job is to be tested for its close (1900-01-01 when none
    ''' is), with the number of tests running and of the job's locks still open.
    ''' </summary>
    Friend Function NextLockTestTime(ByVal JobKey As Guid, ByRef ActiveLockTests As Int32, ByRef NumLocksToTest As Int32) As DateTime
        Dim NextTime As New DateTime(1900, 1, 1)
        SyncLock m_Lock
            NumLocksToTest = 0
            For Each Lock As LockStatus In GetJobLocks(JobKey).Locks.Values
                NumLocksToTest += 1
                If NextTime = New DateTime(1900, 1, 1) OrElse Lock.NextLockTestTime < NextTime Then NextTime = Lock.NextLockTestTime
            Next
        End SyncLock
        ActiveLockTests = m_ActiveLockTests
        Return NextTime
    End Function

    ''' <summary>A lock of the job due for its close test, counted as a running test; Nothing when none is due.</summary>
    Friend Function GetLockToTestClose(ByVal JobKey As Guid, ByRef ActiveLockTests As Int32) As LockStatus
        SyncLock m_Lock
            For Each Lock As LockStatus In GetJobLocks(JobKey).Locks.Values
                If Lock.NextLockTestTime <= DateTime.UtcNow Then
                    ' Not picked again while its test runs.
                    Lock.NextLockTestTime = DateTime.UtcNow.AddSeconds(10)
                    ActiveLockTests = Interlocked.Increment(m_ActiveLockTests)
                    Return Lock
                End If
            Next
        End SyncLock
        ActiveLockTests = m_ActiveLockTests
        Return Nothing
    End Function

    ''' <summary>The file is still open: the lock stays, to be tested at its NextLockTestTime. Returns the number of the job's locks.</summary>
    Friend Function UpdateNextLockTestTime(ByVal JobKey As Guid, ByVal LockItem As LockStatus) As Int32
        SyncLock m_Lock
            Return GetJobLocks(JobKey).Locks.Count
        End SyncLock
    End Function

    Friend Sub DecrementActiveLockTests()
        Interlocked.Decrement(m_ActiveLockTests)
    End Sub
#End Region

#Region "Lock lists"
    Private Shared Function CloneLock(ByVal Lock As LockStatus) As LockStatus
        Return New LockStatus With {.LockId = Lock.LockId, .JobKey = Lock.JobKey, .RelationId = Lock.RelationId, .RootIndex = Lock.RootIndex,
            .RuleIndex = Lock.RuleIndex, .VolumeId = Lock.VolumeId, .Folder = Lock.Folder, .FileName = Lock.FileName,
            .ComputerName = Lock.ComputerName, .LockingServiceSID = Lock.LockingServiceSID, .LockOwner = Lock.LockOwner,
            .LockStartTime = Lock.LockStartTime, .NextLockTestTime = Lock.NextLockTestTime, .Flags = Lock.Flags, .BlockedUsers = Lock.BlockedUsers}
    End Function

    ''' <summary>Queues a lock event for the job's next lock list, and wakes the job to send it; a close ends the lock.</summary>
    Friend Sub QueueLockEventToSend(ByVal JobKey As Guid, ByVal LockEvent As LockStatus)
        Dim Job As Job
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(JobKey)
            Entry.Pending.Add(LockEvent)
            If (LockEvent.Flags And LockStatus.LockStatus_Flags.FileClosed) <> 0 Then
                For Each Pair As KeyValuePair(Of String, LockStatus) In Entry.Locks
                    If Pair.Value.LockId = LockEvent.LockId Then
                        Entry.Locks.Remove(Pair.Key)
                        Exit For
                    End If
                Next
            End If
            Job = Entry.Job
        End SyncLock
        If Job IsNot Nothing AndAlso Job.SendLockStatus IsNot Nothing Then Job.SendLockStatus.Set()
    End Sub

    ''' <summary>
    ''' Sends the job its lock events, or every lock of this agent when the job needs a full list;
    ''' the list is cut to the job's message size. ListTruncated asks the job for its full list.
    ''' Returns Nothing when the job could not be reached; it gets a full list then.
    ''' </summary>
    Friend Function SendLockList(ByVal Job As Job) As LockList
        Dim List As New LockList With {.JobKey = Job.JobKey, .ComServiceId = Job.ComServiceId}
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(Job.JobKey)
            Entry.Job = Job
            If Job.SendFullLockList Then
                ' Cleared as the list is taken, so that a full list asked for while this one goes out is sent after it.
                Job.SendFullLockList = False
                List.Flags = LockList.LockList_Flags.IsFullList
                For Each Lock As LockStatus In Entry.Locks.Values
                    List.Locks.Add(CloneLock(Lock))
                Next
            Else
                List.Locks.AddRange(Entry.Pending)
            End If
            Entry.Pending.Clear()
        End SyncLock
        If Job.RequestFullLockListFromJob Then List.Flags = List.Flags Or LockList.LockList_Flags.ListTruncated
        If List.Flags = LockList.LockList_Flags.None AndAlso List.Locks.Count = 0 Then Return List

        ' Each piece is a list of its own: a job in this process keeps what it is given.
        Dim Flags As LockList.LockList_Flags = List.Flags
        Do
            Dim Piece As New LockList With {.JobKey = List.JobKey, .ComServiceId = List.ComServiceId, .Flags = Flags}
            List.MoveLockStatus(Piece, Job.MaxBufferSize)
            If Not Job.SendLockListToJob(Piece) Then
                Job.SendFullLockList = True
                Return Nothing
            End If
            Flags = Flags And Not LockList.LockList_Flags.IsFullList
        Loop While List.Locks.Count > 0
        Job.RequestFullLockListFromJob = False
        Return List
    End Function

    ''' <summary>
    ''' The locks of the job's other agents, in the order of their blocks: a full list replaces
    ''' those known, a lock without ComputerName ends. A list marked ListTruncated makes the job's
    ''' next list from this agent a full one.
    ''' </summary>
    Friend Sub ProcessLockListFromJob(ByVal JobLockList As LockList, ByVal JobKey As Guid)
        Dim Job As Job
        SyncLock m_Lock
            Dim Entry As JobLocks = GetJobLocks(JobKey)
            If (JobLockList.Flags And LockList.LockList_Flags.IsFullList) <> 0 Then Entry.OtherLocks.Clear()
            If JobLockList.Locks IsNot Nothing Then
                For Each Lock As LockStatus In JobLockList.Locks
                    Entry.LockRecordsProcessed += 1
                    If Len(Lock.ComputerName) = 0 Then
                        Entry.OtherLocks.Remove(Lock.LockId)
                    Else
                        Entry.OtherLocks(Lock.LockId) = Lock
                    End If
                Next
            End If
            Job = Entry.Job
        End SyncLock
        If (JobLockList.Flags And LockList.LockList_Flags.ListTruncated) <> 0 AndAlso Job IsNot Nothing Then
            Job.SendFullLockList = True
            Job.SendLockStatus.Set()
        End If
    End Sub
#End Region

#Region "Driver trace"
    ''' <summary>The locking driver's trace for the job (Nothing: for the service); without a driver only the request is traced.</summary>
    Friend Sub StartDriverTraceForJob(ByVal Job As Job)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("No locking driver to trace. ", True, True)
    End Sub

    Friend Sub StopDriverTraceForJob(ByVal JobKey As Guid)
    End Sub
#End Region

    ''' <summary>Ends the locks of every job; the next LockManagerInstance is a new one.</summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        SyncLock m_Lock
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("LockManager ends with {0:n0} jobs. ", m_Jobs.Count), True, True)
            m_Jobs.Clear()
        End SyncLock
        SyncLock m_InstanceLock
            If m_Instance Is Me Then m_Instance = Nothing
        End SyncLock
    End Sub
End Class
