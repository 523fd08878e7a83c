' Holds the runtime state of one sync job and drives the job from setup to teardown.
' InitializeRelation loads the job's RelationRoots row, builds the root paths and rules, and
' decides on compression, time tolerance and change-journal use. It also claims the job's lock
' file in LockStream; Destructor (reached through Dispose or a failed initialization) later writes
' back the node and file ID counters, updates the row and releases that lock. Between those two
' calls, scanning code moves a folder cursor over the NodeItem tree, draws IDs in blocks, times
' full scans, and invalidates, retries or restores root paths. For SQL protection jobs,
' GetNextSQLEvent and SQLTaskCompleted advance a Backup, CopyFiles, Restore sequence under
' m_SQLStepLock, mostly through shared state in Globals.
Imports DorleTra.MELRADEXCommon
Imports DorleTra
Imports SyncCommonLib.SyncCommon
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports ZendaTec
Imports System.IO
Imports SyncDBLib.DBTables
Imports Utility = ZendaTec.Utility

''' <summary>
''' One instance stands for one configured job (relation). InitializeRelation stores the instance in
''' Globals.CurJobItem and Destructor clears it, so code elsewhere reaches the active job through
''' that global rather than through a reference passed around.
''' </summary>
Friend Class JobItem : Implements IDisposable

    ''' <summary>
    ''' Starts as the class name and is replaced with "JobItem[index]" in InitializeRelation, so
    ''' every routine-stack entry pushed later names which job it came from.
    ''' </summary>
    Private ModuleName As String = "JobItem"
    Private m_RelIndex As Integer
    Private m_RelationId As Integer
    Private m_RelationName As String
    Private m_RetryFileCount As Integer
    ''' <summary>
    ''' Taken from the job row and read as seconds: RetryPath waits this long before each retry, and
    ''' SQL task requests copy it as their file retry delay.
    ''' </summary>
    Private m_RetryFileWait As Double
    Private m_MaxDelWarning As Integer
    Private m_MaxDelCancel As Integer
    Private m_RelationFlags As RelationFlags
    Private m_SavesHistory As Boolean
    Private m_HasMultiWayRule As Boolean
    Private m_HasRestoreRule As Boolean
    Private m_Initialized As Boolean
    ''' <summary>
    ''' m_NodeIdLast is the last node ID handed out and m_NodeIdHigh is the last ID in the block
    ''' reserved from the control table. GetNewNodeId draws a new block when Last reaches High, and
    ''' Destructor writes Last back.
    ''' </summary>
    Private m_NodeIdHigh As Integer
    Private m_NodeIdLast As Integer
    ''' <summary>
    ''' Same block scheme as the node IDs, but with blocks of 1000 drawn from the
    ''' "FileId&lt;relationId&gt;" control value by GetNewFileId.
    ''' </summary>
    Private m_FileIdHigh As Integer
    Private m_FileIdLast As Integer
    ''' <summary>
    ''' Cursor over the folder tree. m_RootNode is the tree top, m_1stLevelNode is the child of the
    ''' root that the cursor is currently under (Nothing while at the root), and m_CurrentNode is
    ''' the folder being processed.
    ''' </summary>
    Private m_RootNode As NodeItem
    Private m_1stLevelNode As NodeItem
    Private m_CurrentNode As NodeItem
    Private m_Roots As RootPathSet
    Private m_LastFullScanDuration As Double
    Private m_LastFullScanFiles As Integer
    Private m_RelPriorityIdx As Integer
    ''' <summary>
    ''' Starts True and can only be lowered, because the property setter refuses True. Once any
    ''' check turns journal use off, it stays off for the life of this instance.
    ''' </summary>
    Private m_UseChangeJournal As Boolean = True
    Private m_LastStarted As Date
    ''' <summary>
    ''' Seeded from the AdjustTime argument of InitializeRelation, then cleared when every root sits
    ''' on an NTFS or ReFS volume.
    ''' </summary>
    Private m_OneHourIsEqual As Boolean
    ''' <summary>
    ''' 1900-01-02 is the "no full scan being timed" sentinel. FullScanStartTime, ScanPause,
    ''' ScanResume, FullScanNumFiles and SaveFullScanStats all test against this exact value.
    ''' </summary>
    Private m_FullScanStartTime As Date = New Date(1900, 1, 2)
    Private m_FullScanDuration As TimeSpan
    Private m_FullScanPaused As Boolean
    Private m_FullScanNumFiles As Integer
    ''' <summary>
    ''' Set by JobMakeBusy while InitializeRelation runs. Destructor treats a non-Nothing stream as
    ''' proof that this process owns the job, and only then writes the job state back and closes the
    ''' stream.
    ''' </summary>
    Public LockStream As FileStream
    Public Rules As RuleSet
    Public FirstUse As Boolean
    Public LicServerFlags As Integer
    Public CompressLevel As Integer
    Public FTPPathPresent As Boolean
    Public ScanSecurDate As Long
    Public HasArchiveRoots As Boolean
    Public MigrateRuleIdx As Integer
    Public UserScanRequested As Boolean
    Public RootScanPending As Boolean
    Public NumFilesDeleted As Integer
    Public BytesDeleted As Long
    Public SourceBytes As Long
    Public SourceBytesForDelta As Long
    Public LocalDeltaBytes As Long
    Public DeltaModeBytes As Long
    Public BytesTransmitted As Long
    Public NumFullScans As Integer
    Public NumSubfolderScans As Integer
    Public NumFolderScans As Integer
    Public NumQueuedForRetry As Integer
    Public NumDateFilterRetries As Integer
    Public DateFilterWarningIssued As Boolean

    Public Property SQLFileBkupSetsToKeep As Integer
        Get
            Return _SQLFileBkupSetsToKeep
        End Get
        Set(ByVal value As Integer)
            _SQLFileBkupSetsToKeep = value
        End Set
    End Property
    Private _SQLFileBkupSetsToKeep As Integer

    ''' <summary>
    ''' Serializes GetNextSQLEvent and SQLTaskCompleted, so that reading and advancing the SQL step
    ''' pair happens as one unit across worker threads.
    ''' </summary>
    Private m_SQLStepLock As Object = New Object
    ''' <summary>
    ''' Set during initialization when any non-source root names a SQL database. It is cleared when
    ''' a copy fails, which keeps the Restore step from being scheduled.
    ''' </summary>
    Private m_SQLRestoreRequested As Boolean = False
    ''' <summary>
    ''' File names of successfully copied backups that qualify for restore. GetNextSQLEvent sorts
    ''' them and picks the restore chain from this list.
    ''' </summary>
    Private m_SQLDbFilesToRestore As List(Of String) = New List(Of String)
    ''' <summary>
    ''' m_SQLBackupInError, m_SQLRestoreInError and m_SQLCopyInError are never reset here. Any one
    ''' of them set suppresses the final trim of backup files in SQLTaskCompleted.
    ''' </summary>
    Private m_SQLBackupInError As Boolean = False
    Private m_SQLRestoreInError As Boolean = False
    Private m_SQLCopyInError As Boolean = False
    ''' <summary>
    ''' Becomes True once a journal event or folder scan for the job has completed. Until then
    ''' SQLTaskCompleted will not choose the step that follows copying.
    ''' </summary>
    Private m_SQLScanJrnlEntryComplete As Boolean = False

    ''' <summary>
    ''' The database to be backed up and trimmed on the source server
    ''' </summary>
    Public Property SQLSouceDataBase As String
        Get
            Return _SQLSouceDataBase
        End Get
        Set(ByVal value As String)
            _SQLSouceDataBase = value
        End Set
    End Property
    Private _SQLSouceDataBase As String


    ''' <summary>
    ''' The same enum fills two roles: SQLNextJobStepToProcess (what to hand out next) and
    ''' SQLJobStepInProgress (what is running now). None in the first means the sequence is
    ''' finished; None in the second means no step is running.
    ''' </summary>
    Public Enum SQLJobStep
        None = 0
        Backup = 1
        CopyFiles = 2
        Restore = 3
        Trim = 3
    End Enum

    ''' <summary>
    ''' Set to Backup at initialization for SQL protection jobs. SQLTaskCompleted moves it forward
    ''' and GetNextSQLEvent reads it to build the next request.
    ''' </summary>
    Public Property SQLNextJobStepToProcess As SQLJobStep
        Get
            Return _SQLNextJobStepToProcess
        End Get
        Set(ByVal value As SQLJobStep)
            _SQLNextJobStepToProcess = value
        End Set
    End Property
    Private _SQLNextJobStepToProcess As SQLJobStep

    ''' <summary>
    ''' Non-None blocks GetNextSQLEvent from handing out another step. This gives one SQL step at a
    ''' time per job.
    ''' </summary>
    Public Property SQLJobStepInProgress As SQLJobStep
        Get
            Return _SQLJobStepInProgress
        End Get
        Set(ByVal value As SQLJobStep)
            _SQLJobStepInProgress = value
        End Set
    End Property
    Private _SQLJobStepInProgress As SQLJobStep

    ''' <summary>
    ''' Created lazily. It first looks for a node already in memory under the key "RelIndex|\", the
    ''' same key format InitSubfolder uses, and builds a fresh root NodeItem only if none is found.
    ''' Either way the first-level pointer is cleared, since the cursor restarts at the top.
    ''' </summary>
    Public ReadOnly Property RootNode() As NodeItem
        Get
            If m_RootNode Is Nothing = True Then
                ' Try to match node in snapshot
                m_RootNode = NodeItem.FindNodeByNodeItemId(RelIndex.ToString & "|\")
                If m_RootNode Is Nothing = True Then
                    m_RootNode = New NodeItem(Me, Nothing, "\", Nothing)
                End If
                m_1stLevelNode = Nothing
            End If
            Return m_RootNode
        End Get
    End Property


    Private m_LastCompleted As Date = New Date(1900, 1, 2)
    Private m_LastNumScanned As Integer

    ''' <summary>
    ''' Computed once, and only after every root is valid. While some paths are still invalid the
    ''' check is skipped and the default False is returned. If any root's volume is neither NTFS nor
    ''' ReFS, the early return leaves AllVolsNTFS False, and later calls keep returning that without
    ''' rechecking.
    ''' </summary>
    Public ReadOnly Property AllNTFSVolumes As Boolean
        Get
            Static HasCheckedVols As Boolean
            Static AllVolsNTFS As Boolean
            If HasCheckedVols = False AndAlso Roots.NumValidPaths = Roots.Count Then
                HasCheckedVols = True
                For i As Integer = 1 To Roots.Count
                    If Roots(i).Volume.FileSystemType <> "NTFS" AndAlso Roots(i).Volume.FileSystemType <> "ReFS" Then
                        Return False
                    End If
                Next
                AllVolsNTFS = True
            End If
            Return AllVolsNTFS
        End Get
    End Property

    ''' <summary>
    ''' Writing the sentinel date resets the accumulated duration, the file count and the paused
    ''' state, which ends the timing. Writing any other date starts a timed segment from that
    ''' moment.
    ''' </summary>
    Public Property FullScanStartTime As Date
        Get
            Return m_FullScanStartTime
        End Get
        Set(ByVal value As Date)
            m_FullScanStartTime = value
            If m_FullScanStartTime = New Date(1900, 1, 2) Then
                m_FullScanDuration = New TimeSpan
                m_FullScanNumFiles = 0
                m_FullScanPaused = False
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FullScanStartTime={0}", m_FullScanStartTime))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does nothing unless a scan is being timed and is not already paused, so calling it twice
    ''' does not count the same interval twice.
    ''' </summary>
    Public Sub ScanPause()
        If m_FullScanStartTime <> New Date(1900, 1, 2) AndAlso m_FullScanPaused = False Then
            Try
                ' Example: timing starts at 10:00 and is paused at 10:30, so 30 minutes are added.
                ' Start is moved to 10:30, so a later resume and pause only add the new segment.
                Dim CurSegmentDuration As TimeSpan = Date.UtcNow - m_FullScanStartTime
                m_FullScanDuration += CurSegmentDuration
                m_FullScanStartTime = Date.UtcNow
                m_FullScanPaused = True
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ScanPause So far m_FullScanDuration={0}", m_FullScanDuration))
                End If
            Catch ex As Exception
                ' If the date arithmetic fails, timing is abandoned by writing the sentinel. That
                ' also zeroes the duration and the file count through the property setter.
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "FullScanStartTime.ToLocalTime=" & FullScanStartTime.ToLocalTime)
                FullScanStartTime = New Date(1900, 1, 2)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Restarts the segment clock at now, so the time spent paused is not counted. Example: pause
    ''' at 10:30, resume at 11:00, pause at 11:15 gives 30 + 15 = 45 minutes in total.
    ''' </summary>
    Public Sub ScanResume()
        If m_FullScanStartTime <> New Date(1900, 1, 2) Then
            m_FullScanStartTime = Date.UtcNow
            m_FullScanPaused = False
            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ScanResume")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates are ignored when no scan is being timed. While paused, only a reset to 0 is
    ''' accepted, so counts reported during a pause do not inflate the saved total.
    ''' </summary>
    Public Property FullScanNumFiles As Integer
        Get
            Return m_FullScanNumFiles
        End Get
        Set(ByVal value As Integer)
            If m_FullScanStartTime <> New Date(1900, 1, 2) Then
                If m_FullScanPaused = False OrElse value = 0 Then
                    m_FullScanNumFiles = value
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property OneHourIsEqual As Boolean
        Get
            Return m_OneHourIsEqual
        End Get
    End Property

    Friend ReadOnly Property LastStarted As Date
        Get
            Return m_LastStarted
        End Get
    End Property

    Friend ReadOnly Property LastCompleted As Date
        Get
            Return m_LastCompleted
        End Get
    End Property

    ''' <summary>
    ''' Journal use can only be switched off. An attempt to set True is logged and discarded, so no
    ''' caller can re-enable it after SetChangeJournalUse has ruled it out.
    ''' </summary>
    Public Property UseChangeJournal As Boolean
        Get
            Return m_UseChangeJournal
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to set UseChangeJournal=True for Job '{0}' ignored. ", m_RelationName))
                Exit Property
            End If
            m_UseChangeJournal = value
        End Set
    End Property

    Public ReadOnly Property RelPriorityIdx As Integer
        Get
            Return m_RelPriorityIdx
        End Get
    End Property

    Public ReadOnly Property LastFullScanDuration As Double
        Get
            Return m_LastFullScanDuration
        End Get
    End Property

    Public ReadOnly Property LastFullScanFiles As Integer
        Get
            Return m_LastFullScanFiles
        End Get
    End Property

    Public ReadOnly Property LastNumScanned As Integer
        Get
            Return m_LastNumScanned
        End Get
    End Property

    Public ReadOnly Property Roots As RootPathSet
        Get
            Return m_Roots
        End Get
    End Property

    Public ReadOnly Property Id As Integer
        Get
            Return m_RelationId
        End Get
    End Property

    Public ReadOnly Property RelIndex As Integer
        Get
            Return m_RelIndex
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_RelationName
        End Get
    End Property

    Public ReadOnly Property RetryFileCount As Integer
        Get
            Return m_RetryFileCount
        End Get
    End Property

    Public ReadOnly Property RetryFileWait As Double
        Get
            Return m_RetryFileWait
        End Get
    End Property

    Public ReadOnly Property MaxDelWarning As Integer
        Get
            Return m_MaxDelWarning
        End Get
    End Property

    Public ReadOnly Property MaxDelCancel As Integer
        Get
            Return m_MaxDelCancel
        End Get
    End Property

    Public ReadOnly Property Flags As RelationFlags
        Get
            Return m_RelationFlags
        End Get
    End Property

    Public ReadOnly Property NumValidPaths As Integer
        Get
            Return m_Roots.NumValidPaths
        End Get
    End Property

    Public ReadOnly Property SavesHistory As Boolean
        Get
            Return m_SavesHistory
        End Get
    End Property

    Public ReadOnly Property HasMultiWayRule As Boolean
        Get
            Return m_HasMultiWayRule
        End Get
    End Property

    Public ReadOnly Property HasRestoreRule As Boolean
        Get
            Return m_HasRestoreRule
        End Get
    End Property

    Public ReadOnly Property SubDir As String
        Get
            Return m_CurrentNode.FullSubFolder
        End Get
    End Property

    Public ReadOnly Property Initialized As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Reports False until initialization has loaded the job flags, even if the stored row has the
    ''' SQL protection flag.
    ''' </summary>
    Public ReadOnly Property IsSQLProtectionJob As Boolean
        Get
            Dim IsSQLJob As Boolean = False
            If Initialized Then
                IsSQLJob = (m_RelationFlags And RelationFlags.SQLDBProtectionJob) <> 0
            End If
            Return IsSQLJob
        End Get
    End Property

    ''' <summary>
    ''' Loads and prepares the job once. Most early exits return False while m_Initialized is still
    ''' False, and the Finally block then runs Destructor. If the job is already initialized, only
    ''' the run counters and CurJobItem are reset, and the function returns False without tearing
    ''' anything down.
    ''' </summary>
    Friend Function InitializeRelation(ByVal parent As JobItemsSet, ByVal RelationId As Integer, ByVal Index As Integer, ByVal AdjustTime As Boolean) As Boolean

        Dim iSave As Integer
        Dim ActiveJobRow As RelationRootsRow
        Try
            m_RelIndex = Index
            m_RelationId = RelationId
            ModuleName = "JobItem[" & Index & "]"
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InitializeRelation")
            m_OneHourIsEqual = AdjustTime

            'Initialize the run time data
            NumFilesDeleted = 0
            ' The per-run byte and delete counters are zeroed on every call, before the
            ' initialized check. Callers can reuse an initialized instance for a new run with
            ' clean statistics.
            BytesDeleted = 0
            SourceBytes = 0
            SourceBytesForDelta = 0
            LocalDeltaBytes = 0
            DeltaModeBytes = 0
            BytesTransmitted = 0

            ' Published before any work so that code reached from here, for example during root or
            ' rule building, can find the job through Globals.
            Globals.CurJobItem = Me

            If m_Initialized = False Then

                ' With no RelationRoots table loaded, the function returns False. Because
                ' m_Initialized is still False, the Finally block calls Destructor.
                If Globals.cSyncDBAccess.Tables Is Nothing OrElse Globals.cSyncDBAccess.Tables.RelationRoots Is Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("RelationRoots table does not exist")
                    Exit Function
                End If

                ActiveJobRow = Globals.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(m_RelationId)
                If ActiveJobRow Is Nothing Then
                    Throw New ApplicationException("Could not locate Job.")
                End If

                With ActiveJobRow
                    m_RelationName = .RelationName

                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Initializing Job: {0}, Id={1}", m_RelationName, m_RelationId))

                    'Initialize progress variables for this Relation
                    Globals.cProgress.StartStep(m_RelationName, m_RelationId, (Globals.SyncObjType <> SyncObjectTypes.OtherFiles), (Globals.SyncObjType <> SyncObjectTypes.OtherFiles))
                    m_RetryFileCount = .RetryFileCount
                    m_RetryFileWait = .RetryFileWait

                    m_MaxDelWarning = .MaxDeletesWarning
                    m_MaxDelCancel = .MaxDeletesCancel

                    m_RelPriorityIdx = parent.PriorityDefs.IdToIndex(.PriorityId)

                    CompressLevel = .Compression
                    ' Any non-zero stored compression value becomes level 6. The stored value only
                    ' says whether to compress, not how hard.
                    If CompressLevel <> 0 Then CompressLevel = 6
                    If (.Flags And RelationFlags.SQLDBProtectionJob) <> 0 Then
                        ' For SQL protection jobs the row's Encryption column is read as the
                        ' number of backup sets to keep.
                        SQLFileBkupSetsToKeep = .Encryption
                    End If


                    m_LastFullScanDuration = .LastFullScanDuration
                    m_LastFullScanFiles = .LastFullScanFiles
                    m_LastNumScanned = .LastNumScanned
                    m_LastStarted = .LastExecuted
                    m_LastCompleted = .LastCompleted
                    ' The stored date is stamped as UTC and kept as a Windows FILETIME count, so
                    ' it can be compared directly with file timestamps in the same form.
                    ScanSecurDate = Date.SpecifyKind(.ScanSecurDate, DateTimeKind.Utc).ToFileTimeUtc


                    m_RelationFlags = CType(.Flags, RelationFlags)

                    ' A SQL protection job always starts its step sequence at Backup.
                    ' GetNextSQLEvent will hand that step out first.
                    If (m_RelationFlags And RelationFlags.SQLDBProtectionJob) <> 0 Then
                        SQLNextJobStepToProcess = SQLJobStep.Backup
                    End If

                    'Flags to 'disable' this Relation as necessary
                    If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                        ' Runs of the OtherFiles object type force the rsync-delta flag on.
                        ' SetChangeJournalUse reads that flag, so journal use stays possible for
                        ' these runs.
                        m_RelationFlags = m_RelationFlags Or RelationFlags.ComputeRsyncDeltas
                    End If

                    FirstUse = ((m_RelationFlags And RelationFlags.FirstTimeUse) > 0)


                End With

                ' A job with no priority of its own (index 0) inherits the schedule's priority.
                ' The result is also made the global current priority.
                If m_RelPriorityIdx = 0 Then m_RelPriorityIdx = Globals.SchedPriorityIdx

                Globals.PriorityIdx = m_RelPriorityIdx

                If Globals.optForceFullScan = True Then
                    UserScanRequested = True
                End If

                ' Outside RepairToday and standalone runs, the job is claimed for this process
                ' through a lock stream. If another process already holds it, an exception aborts
                ' initialization. The skipped modes leave LockStream Nothing, which makes
                ' Destructor skip its write-back.
                If Globals.SyncRunMode <> SyncRunModes.RepairToday AndAlso Globals.StandAloneRelId = 0 Then
                    Dim SyncBusy As New SyncCommonLib.MELRADEXSyncBusy(Globals.cSyncCommon)
                    If SyncBusy.JobMakeBusy(ActiveJobRow, Globals.cSyncCommon.ScheduleId, Globals.ServerSet.LocalServer.ServerId, Globals.ServiceSet.JobId, Me.LockStream) = False Then
                        ' Already processing this Relation
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(4728), Name), EventSeverity.ErrorWarning, EventCategory.System)
                    End If

                    Globals.cProgress.SendRecRelationChanged(ActiveJobRow)
                End If

                m_Roots = New RootPathSet
                m_Roots.BuildPathList(Me)

                ' A SQL job needs a restore phase when a non-source root names a database. That
                ' root is a restore target, and the flag later lets copied backups queue up for
                ' restore.
                If (m_RelationFlags And RelationFlags.SQLDBProtectionJob) <> 0 Then
                    For i As Integer = 1 To m_Roots.Count
                        If (m_Roots(i).IsSQLProtectSource = False) AndAlso (String.IsNullOrEmpty(m_Roots(i).SqlDbName) = False) Then
                            m_SQLRestoreRequested = True
                        End If
                    Next
                End If

                ' With zero usable roots the job is cancelled: PartialSync for OtherFiles runs,
                ' Cancel otherwise. An abort event is logged before returning False.
                If m_Roots.NumValidPaths = 0 Then
                    If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                        Globals.cSyncWatch.CancelJob(SyncStsTypes.PartialSync)
                    Else
                        Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)
                    End If
                    cMELRADEX.MELRADEX_ErrClear()
                    Globals.cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Configuration, String.Format(MELRADEX_Msg(4729), Name), JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Abort)
                    Exit Function
                End If

                ' If any root has a backup root path, NoBackupUntilChange is set in memory, even
                ' when the stored flags lack it.
                If (m_RelationFlags And RelationFlags.NoBackupUntilChange) = 0 Then
                    For i As Integer = 1 To Roots.Count
                        If Len(Roots(i).BackupRootPath) > 0 Then
                            m_RelationFlags = m_RelationFlags Or RelationFlags.NoBackupUntilChange
                            Exit For
                        End If
                    Next
                End If

                m_Roots.ConnectRoots()

                ' ConnectRoots can push the overall status to Cancel or worse. Initialization
                ' stops there and the Finally block tears the job down.
                If Globals.cSyncCommon.SyncStatus >= SyncStsTypes.Cancel Then
                    Exit Function
                End If

                ' Only consulted when the job itself asks for no compression. The first root whose
                ' server carries ForceCompression switches compression to level 6.
                If CompressLevel = 0 Then
                    For h As Integer = 1 To m_Roots.Count
                        If (m_Roots(h).Server.Flags And MELRADEXServerFlags.ForceCompression) <> 0 Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Compression is being forced because {0} specified compression. ", m_Roots(h).Server.ServerName))
                            CompressLevel = 6
                            Exit For
                        End If
                    Next
                End If

                ' If all paths are serviced by the same machine, don't bother compressing.
                ' CopyFile now checks for facility for compressing.
                If CompressLevel <> 0 Then
                    ' Runs after the forcing step. If every root is served by the same agent
                    ' machine (by upper-cased name), compression is turned off, even when a server
                    ' forced it. Example: roots on A, A, B stay compressed; roots on A, A turn it
                    ' off.
                    Dim ComputerName As String = ""
                    Dim moreThanOneMachine As Boolean
                    For h As Integer = 1 To m_Roots.Count

                        If Len(ComputerName) = 0 Then
                            ComputerName = m_Roots(h).ComService.ComServerNameUpper
                        End If

                        If m_Roots(h).ComService.ComServerNameUpper <> ComputerName Then
                            moreThanOneMachine = True
                            Exit For
                        End If
                    Next
                    If moreThanOneMachine = False Then
                        CompressLevel = 0
                        cMELRADEX.cMELRADEXLog.InsertMsg("Compression suppressed because only one agent is used. ")
                    End If
                End If

                ' FTP roots never use compression, and the job set is told an FTP path is present.
                If FTPPathPresent = True Then
                    CompressLevel = 0
                    Globals.JobSet.FTPPathInJob = True
                End If

                ' Walks the roots until one has no volume or a volume that is neither NTFS nor
                ' ReFS. Roots that are Nothing are passed over. Only when the walk gets past the
                ' last root (h > Count) is the one-hour equivalence dropped.
                If FTPPathPresent = False Then
                    Dim h As Integer
                    h = 1
                    Do While h <= m_Roots.Count
                        If m_Roots(h) IsNot Nothing Then
                            If m_Roots(h).Volume Is Nothing Then
                                Exit Do
                            ElseIf m_Roots(h).Volume.FileSystemType <> "NTFS" AndAlso m_Roots(h).Volume.FileSystemType <> "ReFS" Then
                                Exit Do
                            End If
                        End If
                        h += 1
                    Loop

                    If h > m_Roots.Count Then
                        m_OneHourIsEqual = False
                    End If
                End If

                ' Rules are built in every mode except RepairToday. The history and rule flags,
                ' and the journal decision, all depend on them, so SetChangeJournalUse must come
                ' after Rules.Initialize.
                If Globals.SyncRunMode <> SyncRunModes.RepairToday Then
                    ' Scan Rules
                    Rules = New RuleSet
                    Rules.Initialize(Me)

                    ' History is saved only when there is a multi-way rule and the job has
                    ' profiles. SetChangeJournalUse relaxes this to the multi-way test alone when
                    ' journal use is switched off.
                    m_SavesHistory = Rules.HasMultiWayRule AndAlso ((m_RelationFlags And RelationFlags.HasProfiles) <> 0)
                    m_HasMultiWayRule = Rules.HasMultiWayRule
                    m_HasRestoreRule = Rules.HasRestoreRule

                    'Determine use of journal
                    SetChangeJournalUse()

                    If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                        Rules.AddRuleMap(RuleMethods.FO_BackupAndTrim, RuleMethods.FO_BackupOnly)
                    End If
                Else
                    'Don't use change journal on repair close jobs
                    m_RelationFlags = m_RelationFlags And Not RelationFlags.ComputeRsyncDeltas
                    ' RepairToday runs never compute rsync deltas and never use the change
                    ' journal. Rules stays Nothing here unless set elsewhere, which also makes
                    ' NotEnoughPaths return False.
                    UseChangeJournal = False
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Job Id={0}, Name={1}, CompressLevel={2}, SQLFileBkupSetsToKeep={3}", Id, Name, CompressLevel, SQLFileBkupSetsToKeep) & vbCrLf &
                        String.Format("Flags={0}", Flags.ToString) & vbCrLf &
                        String.Format("FTPPathPresent={0}, HasArchiveRoots={1}, HasMultiWayRule={2}, HasRestoreRule={3}, MaxDelCancel={4}, MaxDelWarning={5}", FTPPathPresent, HasArchiveRoots, HasMultiWayRule, HasRestoreRule, MaxDelCancel, MaxDelWarning))
                End If

                ' Checked after rules exist, because NotEnoughPaths judges paths per rule
                ' direction. Failing here cancels the job the same way as having no valid paths.
                If NotEnoughPaths() = True Then
                    If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                        Globals.cSyncWatch.CancelJob(SyncStsTypes.PartialSync)
                    Else
                        Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)
                    End If
                    cMELRADEX.MELRADEX_ErrClear()
                    Globals.cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.Configuration, String.Format(MELRADEX_Msg(4729), Name), JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Abort)
                    Exit Function
                End If

                ' Runs before DeleteObsoleteNodes, so duplicate and orphaned node rows are already
                ' gone when obsolete nodes are pruned.
                CleanupBadHistory(ActiveJobRow)

                NodeItem.DeleteObsoleteNodes(Me)
                Globals.cProgress.StartInitTask(MELRADEX_Msg(658))

                'Initialize the Volume root pathanmes table
                If Globals.cArchiveRuleSet IsNot Nothing Then
                    Globals.cArchiveRuleSet.UpdateDatabase()
                End If

                'Finish libizing the Relation
                m_Initialized = (m_Roots.Count > 0 AndAlso Rules IsNot Nothing AndAlso Rules.Count > 0)
                ' The job counts as initialized only with at least one root and a rule set holding
                ' at least one rule. A False result leads the Finally block to call Destructor.
                Return m_Initialized
            End If
        Catch ex As Exception
            ' On an exception, OtherFiles runs are marked PartialSync and the exception is
            ' rethrown. Destructor still runs from Finally because m_Initialized is False.
            MELRADEX_AssertErrAttach(ex)

            If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                Globals.cSyncWatch.CancelJob(SyncStsTypes.PartialSync)
            End If
            Throw
        Finally
            ' Every path that leaves the job uninitialized releases what was acquired, including
            ' the lock stream, through Destructor. The routine stack is popped last.
            If m_Initialized = False Then
                Destructor()
            End If
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try

    End Function

    ''' <summary>
    ''' Removes broken node and history rows for this job when the "NeedNodeFix2R&lt;relationId&gt;"
    ''' control value asks for it, then clears that value.
    ''' </summary>
    Private Sub CleanupBadHistory(ByVal RelationRootsRow As SyncDBLib.DBTables.RelationRootsRow)

        Dim iSave As Integer
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CleanupBadHistory")

            ' The cleanup runs only if the job saves history, or if the row's LastCompleted is
            ' more than a day ago. Otherwise the request stays pending until a later run meets one
            ' of these.
            If Globals.cSyncDBAccess.ControlValueGet("NeedNodeFix2R" & RelationRootsRow.RelationId, False) = True Then
                If m_SavesHistory = True OrElse RelationRootsRow.LastCompleted < Date.UtcNow.AddDays(-1) Then

                    ' There is not really an older period.
                    Globals.cProgress.StartInitTask(MELRADEX_Msg(4353))
                    Try
                        ' The whole repair runs under the LockTables mutex, released in the inner
                        ' Finally, so other table users do not see half-deleted node trees.
                        Globals.cSyncCommon.LockTables.WaitOne()
                        If Globals.cAdoNet.IsSqlServer = True Then
                            If Globals.cAdoNet.IsSqlServer2005 = True Then
                                Dim rows As Integer
                                Dim SQLStr As String
                                ' Deletes duplicate nodes (same relation, parent and name) and
                                ' keeps the one with the lowest NodeId. Deletes go in batches of
                                ' 5000 and the loop repeats until a batch removes nothing, which
                                ' keeps each statement short.
                                Do

                                    SQLStr = "Delete top (5000) N from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                        "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId " &
                                        "and N.NodeId not in (Select LowNodeId = Min(N.NodeId) from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                        "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) "
                                    rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                    If rows > 0 Then
                                        Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4731), rows, Name), AlwaysLog:=True, JobId:=Id)
                                    End If
                                Loop While rows > 0
                                ' Removes nodes whose parent row no longer exists, except top
                                ' nodes with ParentNodeId 0. Each pass can orphan the next level
                                ' down, so the loop repeats. Example: deleting parent P orphans
                                ' child C, which goes on pass two; grandchild G goes on pass
                                ' three; pass four deletes 0 and ends.
                                Do
                                    SQLStr = "Delete top (5000) N from Nodes as N Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " &
                                        "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0"
                                    rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                    If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4732), rows, Name), AlwaysLog:=True, JobId:=Id)
                                Loop While rows > 0

                                ' History rows are matched to nodes only after all node deletes,
                                ' so rows belonging to any node removed above are caught in this
                                ' sweep.
                                Do
                                    SQLStr = "Delete top (5000) FileHistory from FileHistory as H Left Join Nodes as N on N.NodeId = H.NodeId and N.RelationId = H.RelationId " &
                                        "WHERE H.RelationId = " & m_RelationId & " and N.NodeId is null"
                                    rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                    If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4733), rows, Name), AlwaysLog:=True, JobId:=Id)
                                Loop While rows > 0

                                ' Same sweep for pending file actions whose node no longer exists.
                                Do
                                    SQLStr = "Delete top (5000) FileActions from FileActions as F Left Join Nodes as N on N.NodeId = F.NodeId and N.RelationId = F.RelationId " &
                                        "WHERE F.RelationId = " & m_RelationId & " and N.NodeId is null"
                                    rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                    If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4734), rows, Name), AlwaysLog:=True, JobId:=Id)
                                Loop While rows > 0

                            Else
                                Dim rows As Integer
                                Dim SQLStr As String
                                ' SQL Server releases before 2005 use the same deletes without the
                                ' TOP batch limit. Only the orphan-node delete still repeats,
                                ' because it is the only step that can create new matches.
                                SQLStr = "Delete N from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                    "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId " &
                                    "and N.NodeId not in (Select LowNodeId = Min(N.NodeId) from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                    "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) "
                                rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4731), rows, Name), AlwaysLog:=True, JobId:=Id)

                                Do
                                    SQLStr = "Delete N from Nodes as N Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " &
                                        "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0"
                                    rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                    If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4732), rows, Name), AlwaysLog:=True, JobId:=Id)
                                Loop While rows > 0

                                SQLStr = "Delete FileHistory from FileHistory as H Left Join Nodes as N on N.NodeId = H.NodeId and N.RelationId = H.RelationId " &
                                        "WHERE H.RelationId = " & m_RelationId & " and N.NodeId is null"
                                rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4733), rows, Name), AlwaysLog:=True, JobId:=Id)

                                SQLStr = "Delete FileActions from FileActions as F Left Join Nodes as N on N.NodeId = F.NodeId and N.RelationId = F.RelationId " &
                                        "WHERE F.RelationId = " & m_RelationId & " and N.NodeId is null"
                                rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4734), rows, Name), AlwaysLog:=True, JobId:=Id)
                            End If
                        Else
                            Dim rows As Integer
                            Dim SQLStr As String
                            ' Engines other than SQL Server get the "Delete N.*" syntax. The order
                            ' is the same: duplicates, repeated orphan passes, then history and
                            ' actions.
                            SQLStr = "Delete N.* from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId " &
                                "and N.NodeId not in (Select Min(N.NodeId) from Nodes as N inner join Nodes as N2 on N2.ParentNodeId = N.ParentNodeId and N2.RelationId = N.RelationId and N2.NodeName = N.NodeName " &
                                "WHERE N.RelationId = " & m_RelationId & " and N2.NodeId <> N.NodeId group by N.RelationId, N.ParentNodeId, N.NodeName) "
                            rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                            If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4731), rows, Name), AlwaysLog:=True, JobId:=Id)

                            Do
                                SQLStr = "Delete N.* from Nodes as N Left Join Nodes as NP on NP.NodeId = N.ParentNodeId and N.RelationId = NP.RelationId " &
                                    "WHERE N.RelationId = " & m_RelationId & " and NP.NodeId is null and N.ParentNodeId <> 0"
                                rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                                If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4732), rows, Name), AlwaysLog:=True, JobId:=Id)
                            Loop While rows > 0

                            SQLStr = "Delete FileHistory.* from FileHistory Left Join Nodes as N on N.NodeId = FileHistory.NodeId and N.RelationId = FileHistory.RelationId " &
                                    "WHERE FileHistory.RelationId = " & m_RelationId & " and N.NodeId is null"
                            rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                            If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4733), rows, Name), AlwaysLog:=True, JobId:=Id)

                            SQLStr = "Delete FileActions.* from FileActions Left Join Nodes as N on N.NodeId = FileActions.NodeId and N.RelationId = FileActions.RelationId " &
                                    "WHERE FileActions.RelationId = " & m_RelationId & " and N.NodeId is null"
                            rows = Globals.cAdoNet.ExecuteCmd(SQLStr, Timeout:=1200)
                            If rows > 0 Then Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans, String.Format(MELRADEX_Msg(4734), rows, Name), AlwaysLog:=True, JobId:=Id)
                        End If
                        ' The request flag is cleared only after every delete succeeded. An
                        ' exception leaves it set so the cleanup runs again next time.
                        Globals.cSyncDBAccess.ControlValueSet("NeedNodeFix2R" & m_RelationId, False)
                    Finally
                        Globals.cSyncCommon.LockTables.ReleaseMutex()
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Sub

    ''' <summary>
    ''' Passes False, which is the path that actually tears the job down through Destructor.
    ''' Finalization is then suppressed.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True only a log line is written and nothing is released. Any exception is
    ''' attached and shown as a critical debug notice instead of being rethrown.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        Dim iSave As Integer
        Try
            If FromFinalize = True Then
                cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called")
            Else
                iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose")

                Destructor()

                cMELRADEX.MELRADEX_RoutinePop(iSave)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Hands out node IDs from a reserved block of 200. Example: with Last = High = 0, a block is
    ''' reserved; if it starts at 401, this returns 401 with High 600, later calls give 402 to 600,
    ''' and the call after 600 reserves the next block.
    ''' </summary>
    Friend Function GetNewNodeId() As Integer
        If m_NodeIdLast >= m_NodeIdHigh Then
            m_NodeIdLast = GetNewControlNum("NodeId" & m_RelationId, 200)
            m_NodeIdHigh = m_NodeIdLast + 200 - 1
        Else
            m_NodeIdLast += 1
        End If
        Return m_NodeIdLast
    End Function

    ''' <summary>
    ''' On the first call (m_FileIdLast = 0) the stored counter is compared with the highest FileId
    ''' already in FileActions and FileHistory. If either is higher the counter is raised, so new
    ''' IDs do not collide with existing rows.
    ''' </summary>
    Friend Function GetNewFileId() As Integer
        If m_FileIdLast = 0 Then
            Try
                Globals.cSyncCommon.LockTables.WaitOne()
                ' First time
                Dim control As Integer = Globals.cSyncDBAccess.ControlValueGet("FileId" & m_RelationId, m_FileIdLast)

                Dim objMaxFile As Object = Nothing
                ' An empty table returns DBNull and is ignored. Only a maximum above the stored
                ' counter triggers the diagnostic event and the counter update.
                Globals.cAdoNet.ExecuteCmd("Select max(FileId) from FileActions Where RelationId=" & Me.m_RelationId, , , , , objMaxFile, True)
                If objMaxFile IsNot Nothing AndAlso IsDBNull(objMaxFile) = False AndAlso CInt(objMaxFile) > control Then
                    Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans,
                           String.Format(MELRADEX_Msg(4358), control) &
                          String.Format(MELRADEX_Msg(4359), CInt(objMaxFile)) &
                           MELRADEX_Msg(4360), , , False, , , , , Id)
                    Globals.cSyncDBAccess.ControlValueSet("FileId" & m_RelationId, CInt(objMaxFile), control)
                End If

                objMaxFile = Nothing
                Globals.cAdoNet.ExecuteCmd("Select max(FileId) from FileHistory Where RelationId=" & Me.m_RelationId, , , , , objMaxFile, True)
                If objMaxFile IsNot Nothing AndAlso IsDBNull(objMaxFile) = False AndAlso CInt(objMaxFile) > control Then
                    Globals.cSyncCommon.LogEvent(EventSeverity.Diagnostic, EventCategory.FolderScans,
                           String.Format(MELRADEX_Msg(4358), control) &
                          String.Format(MELRADEX_Msg(4359), CInt(objMaxFile)) &
                           MELRADEX_Msg(4360), , , False, , , , , Id)
                    Globals.cSyncDBAccess.ControlValueSet("FileId" & m_RelationId, CInt(objMaxFile), control)
                End If

            Catch ex As Exception
                Throw
            Finally
                Globals.cSyncCommon.LockTables.ReleaseMutex()
            End Try
        End If

        ' Same block scheme as node IDs, with blocks of 1000. Example: a block starting at 5001
        ' gives IDs 5001 to 6000 before another block is reserved.
        If m_FileIdLast >= m_FileIdHigh Then
            m_FileIdLast = GetNewControlNum("FileId" & m_RelationId, 1000)
            m_FileIdHigh = m_FileIdLast + 1000 - 1
        Else
            m_FileIdLast += 1
        End If

        Return m_FileIdLast

    End Function

    ''' <summary>
    ''' Releases everything the job acquired and records its outcome. Most of the work is gated on
    ''' LockStream, so jobs that never claimed the lock only stop monitoring and release licenses.
    ''' </summary>
    Private Sub Destructor()

        Dim iSave As Integer
        Dim DoReset As Boolean
        Dim JobListLocked As Boolean

        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Destructor")

            Globals.CurJobItem = Nothing
            Dim dummy1 As Integer
            Dim dummy2 As Integer
            ' Releases every license held for this job. The two counts it returns are not used.
            Globals.cSyncLicense.SaveLicenseChanges(dummy1, dummy2, bForce:=False, ReleaseAll:=True)

            Globals.cSyncWatch.StopMonitoringRelation(RelIndex)

            ' Takes the job-list mutex and then the table mutex, and sets the flag so Finally
            ' releases both in reverse order. ClearFirstUse, called below, waits on LockTables
            ' again, which works because a mutex can be re-entered by the thread that owns it.
            Globals.JobSet.LockJobList.WaitOne()
            Globals.cSyncCommon.LockTables.WaitOne()
            JobListLocked = True
            ' Reached only when this process claimed the job through JobMakeBusy. Without that
            ' claim the shared row and counters are left alone.
            If LockStream IsNot Nothing Then
                ' Initialized

                If Globals.cSyncDBAccess.daSQLMELRADEX_Control Is Nothing AndAlso Globals.cSyncDBAccess.daSQLMELRADEX_Control Is Nothing Then
                    Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.MELRADEX_Control)
                End If

                Globals.cSyncDBAccess.DataAdapterFill(Globals.cSyncDBAccess.Tables.MELRADEX_Control, False)
                ' Saves the last node ID used and zeroes High, so a later GetNewNodeId reserves a
                ' fresh block instead of continuing from a block that was given back.
                If m_NodeIdLast > 0 Then
                    Globals.cSyncDBAccess.ControlValueSet("NodeId" & m_RelationId, m_NodeIdLast)
                    m_NodeIdHigh = 0
                End If
                If m_FileIdLast > 0 Then
                    Globals.cSyncDBAccess.ControlValueSet("FileId" & m_RelationId, m_FileIdLast)
                    m_FileIdHigh = 0
                End If

                ' The job-set abort flag, set by InvalidatePath, is folded into the global flag
                ' that outlives this job.
                Globals.AnyRelationAborted = Globals.AnyRelationAborted Or Globals.JobSet.RelationAborted

                ' Only track count during the first scan
                Globals.JobPathsInvalidated += (m_Roots.Count - NumValidPaths)

                ' Obsolete-node pruning and the first-use reset apply only to a job that finished
                ' initializing.
                If m_Initialized = True Then

                    Dim cumulativerelationstats As JobStatistics
                    cumulativerelationstats = Globals.cProgress.CurrentRelationStatistics

                    If Globals.SyncRunMode <> SyncRunModes.Preview Then
                        NodeItem.DeleteObsoleteNodes(Me)
                    End If

                    ' The first-use markers are cleared only after a clean, non-preview,
                    ' non-archive, non-storage-fee file sync with no warnings and no cancel or
                    ' partial status. Status -1 also blocks the reset.
                    If cumulativerelationstats.NumWarnings = 0 AndAlso
                        Globals.cSyncCommon.SyncStatus <> SyncStsTypes.Cancel AndAlso
                        Globals.cSyncCommon.SyncStatus <> SyncStsTypes.PartialSync AndAlso
                        CInt(Globals.cSyncCommon.SyncStatus) <> -1 AndAlso
                        Globals.SyncObjType <> SyncObjectTypes.OtherFiles AndAlso
                            Globals.SyncRunMode <> SyncRunModes.ArchiveByAge AndAlso
                            Globals.SyncRunMode <> SyncRunModes.Preview AndAlso
                            Globals.SyncRunMode <> SyncRunModes.StorageFee Then

                        If FirstUse OrElse (Flags And MELRADEXEnumLib.MFTEnums.RelationFlags.UntrimmedFile) <> 0 Then DoReset = True
                        For i As Integer = 1 To m_Roots.Count
                            If m_Roots(i).PathFirstUse = True Then DoReset = True
                        Next
                    End If
                End If

                ' The table is refilled before the row is changed so the update is based on the
                ' current database row. Clearing the busy IDs frees the job for other processes.
                Globals.cSyncDBAccess.DataAdapterFill(Globals.cSyncDBAccess.Tables.RelationRoots, False)
                Dim RelationRootsRow As RelationRootsRow
                RelationRootsRow = Globals.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Me.Id)

                If RelationRootsRow IsNot Nothing Then
                    With RelationRootsRow
                        .BusyScheduleId = 0
                        .BusyProcessId = 0

                        ' ScanSecurDate and the schedule ID move forward only on runs that did not
                        ' end in Cancel or worse. OtherFiles runs always move them forward.
                        If Globals.cSyncCommon.SyncStatus < SyncStsTypes.Cancel OrElse Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                            .ScanSecurDate = .LastExecuted
                            If Globals.cSyncCommon.ScheduleId > 0 Then
                                .LastScheduleId = Globals.cSyncCommon.ScheduleId
                            End If
                        End If
                    End With

                    Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRoots)
                    Globals.cProgress.SendRecRelationChanged(RelationRootsRow)
                End If

                ' The first-use reset is gated by the same status rule as the row update, on top
                ' of the conditions that set DoReset.
                If Globals.cSyncCommon.SyncStatus < SyncStsTypes.Cancel OrElse Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                    If DoReset Then ClearFirstUse()
                End If

                ' After a successful RepairToday run, completed preview scans are dropped and each
                ' valid root's journal is checkpointed from its preview position.
                If Globals.cSyncCommon.SyncStatus < SyncStsTypes.Cancel AndAlso Globals.SyncRunMode = SyncRunModes.RepairToday Then
                    NodeItem.DeleteCompletedPreviewScans()
                    CheckpointPreviewedJournals()
                End If

                ' Closing the stream releases the "_R<id>.tmp" lock file. A failure here is only
                ' recorded, so the rest of the teardown still runs.
                Try
                    LockStream.Close()
                    LockStream.Dispose()
                    LockStream = Nothing
                    cMELRADEX.cMELRADEXLog.InsertMsg("Lock file released=" & Globals.cSyncCommon.LockPathBasePath(False) & "_R" & Me.Id & ".tmp")
                Catch ex As Exception
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, ex)
                End Try

                If Globals.SyncObjType <> SyncObjectTypes.OtherFiles Then
                    Globals.cProgress.SendStatus()
                End If

                ' Statistics are logged before the roots are disposed, while names and counters
                ' are still available.
                LogRelationStats()

                m_Roots.Dispose()
                m_Roots = Nothing

                If Rules IsNot Nothing Then
                    Rules.Dispose()
                    Rules = Nothing
                End If

            End If

            ' m_Initialized is cleared last, so a failed or finished job cannot be mistaken for a
            ' live one. InitializeRelation can then set the instance up again.
            GC.SuppressFinalize(Me)
            m_Initialized = False

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
            ' Mutexes are released only if both were acquired, in the reverse order of
            ' acquisition.
            If JobListLocked = True Then
                Globals.cSyncCommon.LockTables.ReleaseMutex()
                Globals.JobSet.LockJobList.ReleaseMutex()
            End If
        End Try

    End Sub

    ' Only clear this after m_PreviewComplete is set for all Jobs
    Private Sub CheckpointPreviewedJournals()
        ' Invalid roots are skipped because their volume cannot be checkpointed. Each valid root's
        ' volume moves its journal position to where the preview finished for this job index.
        For i As Integer = 1 To Me.Roots.Count
            If Roots(i).IsValid = True Then
                Roots(i).Volume.CheckpointFromPreviewComplete(Me.RelIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the job and its roots as past their first run, in memory and in the database, under
    ''' LockTables. Errors are reported and not rethrown.
    ''' </summary>
    Friend Sub ClearFirstUse()
        Dim i As Integer
        Dim RelationRootsRow As RelationRootsRow
        Dim RootPathRow As RootPathsRow
        Dim iSave As Integer
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ClearFirstUse")

            ' UserScanRequested is cleared along with the first-use flag, so a forced full scan
            ' does not repeat on the next run.
            Globals.cSyncCommon.LockTables.WaitOne()
            Me.FirstUse = False
            m_RelationFlags = m_RelationFlags And Not RelationFlags.FirstTimeUse

            UserScanRequested = False

            Globals.cSyncDBAccess.DataAdapterFill(Globals.cSyncDBAccess.Tables.RelationRoots, False)
            RelationRootsRow = Globals.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Me.Id)
            If RelationRootsRow IsNot Nothing Then
                ' Both UntrimmedFile and FirstTimeUse are removed, and the row is written only if
                ' that changes its flags.
                Dim flags As Integer = RelationRootsRow.Flags And Not (RelationFlags.UntrimmedFile Or RelationFlags.FirstTimeUse)
                If flags <> RelationRootsRow.Flags Then
                    RelationRootsRow.Flags = flags
                End If
            End If
            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRoots)

            ' Only valid roots still marked first-use are updated. Their CleanCompletedFullScan
            ' flag is removed with a direct UPDATE rather than through the dataset.
            For i = 1 To m_Roots.Count
                If m_Roots(i).PathFirstUse = True AndAlso m_Roots(i).IsValid = True Then
                    m_Roots(i).PathFirstUse = False
                    RootPathRow = Globals.cSyncDBAccess.Tables.RootPaths.FindByRelationIdRootNumber(Id, CShort(m_Roots(i).PathNum))
                    If RootPathRow IsNot Nothing Then
                        Dim flags As Integer = RootPathRow.Flags And Not RootPathFlags.CleanCompletedFullScan
                        If flags <> RootPathRow.Flags Then
                            Globals.cAdoNet.ExecuteCmd(String.Format("Update RootPaths Set Flags={0} where RelationId={1} and RootNumber={2}", flags, Id, CShort(m_Roots(i).PathNum)))
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Globals.cSyncCommon.DebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
            Globals.cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub


    ''' <summary>
    ''' Saves duration and file count of a completed full scan to the job row and returns True when
    ''' something was saved. Nothing is saved while a scan is pending or untimed.
    ''' </summary>
    Friend Function SaveFullScanStats() As Boolean

        Dim iSave As Integer
        Dim AnyFullScans As Object

        If m_FullScanStartTime <> New Date(1900, 1, 2) AndAlso
            NodeItem.NumPendingScans <= 0 Then

            Try
                iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveFullScanStats")

                Globals.cSyncCommon.LockTables.WaitOne()

                AnyFullScans = Nothing
                ' Counts queued items for this job whose joined sub-path ends in "*", that is,
                ' queued whole-folder scans.
                Dim sqlcmd As String = "Select count(*) from Queue Where RelationId=" & m_RelationId & " AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) = '*'"

                Globals.cAdoNet.ExecuteCmd(sqlcmd, , , , , AnyFullScans, True)

                If AnyFullScans IsNot Nothing Then
                    ' More than one still-outstanding scan means the full scan is not finished.
                    ' Example: 4 queued and 2 completed journal scans leave 2, so it exits; 3 and
                    ' 2 leave 1 and it saves. Exiting here keeps the timing running.
                    If CInt(AnyFullScans) - Globals.cQueueMgr.NumCompletedJrnlScans(Me.RelIndex) > 1 Then
                        Exit Try
                    End If
                End If

                ' Pausing folds the running segment into m_FullScanDuration before it is stored.
                ScanPause()

                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ScanDuration={0}, NumFilesScanned={1}", m_FullScanDuration.ToString, FullScanNumFiles))

                Try
                    Globals.cSyncCommon.LockTables.WaitOne()

                    Globals.cSyncDBAccess.DataAdapterFill(Globals.cSyncDBAccess.Tables.RelationRoots, False)
                    Dim RelationRootsRow As RelationRootsRow = Globals.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
                    ' A total of 24 hours or more is stored as zero. Example: 25 hours becomes 0
                    ' seconds, while 23 hours is stored as 82800 seconds.
                    If m_FullScanDuration.TotalHours >= 24 Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_FullScanDuration={0} and is considered too long to be useful and is being discarded. ", m_FullScanDuration))
                        m_FullScanDuration = New TimeSpan
                    End If

                    With RelationRootsRow
                        .LastFullScanDate = Date.UtcNow
                        .LastFullScanDuration = m_FullScanDuration.TotalSeconds
                        .LastFullScanFiles = FullScanNumFiles
                        m_LastFullScanDuration = .LastFullScanDuration
                        m_LastFullScanFiles = .LastFullScanFiles
                    End With

                    Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRoots)
                    SaveFullScanStats = True
                Catch ex As Exception
                    Throw
                Finally
                    Globals.cSyncCommon.LockTables.ReleaseMutex()
                End Try

                ' Writing the sentinel ends timing and resets duration, count and paused state.
                ' The error path does the same, so a failed save never leaves timing half-open.
                FullScanStartTime = New Date(1900, 1, 2)
            Catch ex As Exception
                Globals.cSyncCommon.DebugNotify(ex)
                FullScanStartTime = New Date(1900, 1, 2)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(iSave)
                Globals.cSyncCommon.LockTables.ReleaseMutex()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Logs how the job ended, writes job statistics and, for multi-step file syncs, adds a per-job
    ''' summary to the end-of-job alert text.
    ''' </summary>
    Private Sub LogRelationStats()
        Dim iSave As Integer
        Dim msg As String
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LogRelationStats")

            ' A cancel event naming the user and source is logged only for a named canceller other
            ' than "SYSTEM", outside OtherFiles runs.
            If Globals.cSyncCommon.SyncStatus = SyncStsTypes.Cancel OrElse Globals.cSyncCommon.SyncStatus = SyncStsTypes.PartialSync Then
                If Len(Globals.CanceledBy) > 0 AndAlso
                    Globals.SyncObjType <> SyncObjectTypes.OtherFiles AndAlso Globals.CanceledBy.ToUpperInvariant <> "SYSTEM" Then
                    cMELRADEX.MELRADEX_ErrClear()
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.ManualTriggers, String.Format(MELRADEX_Msg(4735), m_RelationName, Globals.CanceledBy, Globals.CanceledFrom), JobId:=Id)
                End If
            End If

            ' Preview runs change nothing, so their byte counts are not written as statistics.
            If Globals.SyncRunMode <> SyncRunModes.Preview Then
                Globals.JobSet.WriteStatistics(BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Me, False)
            End If

            ' The summary is written only when the run has more than one step and is a plain file
            ' sync. A single-job run gets no per-job block.
            If Globals.cProgress.StepCount > 1 AndAlso Globals.SyncObjType = SyncObjectTypes.Syncfiles Then
                Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Summary, String.Format(MELRADEX_Msg(4736), m_RelationName), JobId:=m_RelationId)

                Dim totalstats As JobStatistics

                totalstats = Globals.cProgress.CurrentRelationStatistics

                If Globals.SyncRunMode = SyncRunModes.Preview Then
                    msg = String.Format(MELRADEX_Msg(4737) & MELRADEX_Msg(4738), totalstats.FoldersAdded, totalstats.FoldersAltered, totalstats.FoldersDeleted, totalstats.FoldersScanned)
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Jobs, msg, JobId:=m_RelationId)
                    msg = String.Format(MELRADEX_Msg(4739),
                        cMELRADEX.MELRADEX_FormatByteCount(totalstats.BytesCopied, False, , , ),
                        cMELRADEX.MELRADEX_FormatByteCount(BytesDeleted, False, , , ),
                        totalstats.FilesAdded,
                        totalstats.FilesReplaced,
                        totalstats.FilesAltered,
                        totalstats.FilesDeleted,
                        totalstats.FilesScanned)
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Jobs, msg, JobId:=m_RelationId)
                Else

                    ' Each job's block in the alert message is separated from the one before by a
                    ' blank line. The first job's block starts without it.
                    If Len(Globals.JobSet.EOJAlertRecord.Message) > 0 Then Globals.JobSet.EOJAlertRecord.Message &= ControlChars.CrLf & ControlChars.CrLf
                    Globals.JobSet.EOJAlertRecord.Message &= String.Format("Statistics for Job: {0}", m_RelationName)

                    msg = String.Format(MELRADEX_Msg(4740), totalstats.FoldersAdded, totalstats.FoldersAltered, totalstats.FoldersDeleted, totalstats.FoldersScanned)
                    Globals.JobSet.EOJAlertRecord.Message = Globals.JobSet.EOJAlertRecord.Message & ControlChars.CrLf & msg
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Summary, msg, JobId:=m_RelationId)
                    msg = String.Format(MELRADEX_Msg(4741),
                        cMELRADEX.MELRADEX_FormatByteCount(totalstats.BytesCopied, False, , , ),
                        cMELRADEX.MELRADEX_FormatByteCount(BytesDeleted, False, , , ),
                        totalstats.FilesAdded,
                        totalstats.FilesReplaced,
                        totalstats.FilesAltered,
                        totalstats.FilesDeleted,
                        totalstats.FilesScanned)
                    Globals.JobSet.EOJAlertRecord.Message = Globals.JobSet.EOJAlertRecord.Message & ControlChars.CrLf & msg
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Summary, msg, JobId:=m_RelationId)
                End If

                msg = String.Format(MELRADEX_Msg(6672), totalstats.NumWarnings, totalstats.NumExceptions, cMELRADEX.MELRADEX_FormatByteCount(BytesTransmitted, False, , , ))

                If Globals.SyncRunMode <> SyncRunModes.Preview Then
                    Globals.JobSet.EOJAlertRecord.Message = Globals.JobSet.EOJAlertRecord.Message & ControlChars.CrLf & msg
                End If
                Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Summary, msg, JobId:=m_RelationId)

                ' The same step duration is used for both the canceled and the completed message,
                ' and also as the event's Seconds value.
                Dim AdjustedSeconds As Double = Globals.cProgress.StepDuration.TotalSeconds

                If Globals.cSyncCommon.SyncStatus = SyncStsTypes.Cancel OrElse Globals.cSyncCommon.SyncStatus = SyncStsTypes.PartialSync Then
                    msg = String.Format("Job ""{0}"" Canceled. Duration {1}. ", m_RelationName, cMELRADEX.MELRADEX_FormatDuration(AdjustedSeconds))
                    If Globals.SyncRunMode <> SyncRunModes.Preview Then
                        Globals.JobSet.EOJAlertRecord.Message = Globals.JobSet.EOJAlertRecord.Message & ControlChars.CrLf & msg
                    End If

                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.JobCompleted, msg, Bytes:=totalstats.BytesCopied, Seconds:=AdjustedSeconds, JobId:=m_RelationId)
                Else
                    msg = String.Format(MELRADEX_Msg(4745) & MELRADEX_Msg(4744), m_RelationName, cMELRADEX.MELRADEX_FormatDuration(AdjustedSeconds))
                    If Globals.SyncRunMode <> SyncRunModes.Preview Then
                        Globals.JobSet.EOJAlertRecord.Message = Globals.JobSet.EOJAlertRecord.Message & ControlChars.CrLf & msg
                    End If
                    Globals.cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.JobCompleted, msg, Bytes:=totalstats.BytesCopied, Seconds:=AdjustedSeconds, JobId:=m_RelationId)
                End If

                totalstats = Nothing
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Sub

    ''' <summary>
    ''' Marks a root path as lost. It returns False when the job can continue (the path is retried
    ''' or was already invalid) and True when too few paths remain and the job is aborted.
    ''' </summary>
    Public Function InvalidatePath(ByVal Index As Integer, Optional ByVal LogError As Boolean = True) As Boolean

        Dim dummy As Boolean
        Dim iSave As Integer

        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InvalidatePath")
            cMELRADEX.MELRADEX_ErrClear()
            ' Read before the flag is cleared below. A root whose journal connection failed in
            ' SetChangeJournalUse carries this flag, and it decides whether its agent connections
            ' are dropped.
            Dim AutoExit As Boolean = m_Roots(Index).InvalidateForConnectionLoss
            If Index > 0 Then
                ' Always invalidate on connection refusal
                cMELRADEX.cMELRADEXLog.InsertMsg("Request to invalidate Path=" & m_Roots(Index)(False))
                m_Roots(Index).InvalidateForConnectionLoss = False

                Globals.g_PathLostOnCurrentJournalItem = True

                ' A path that is already invalid only notifies the watcher again. No second log
                ' entry or queue marking follows.
                If m_Roots(Index).IsValid = False Then
                    Globals.cSyncWatch.RootPathWasDropped(m_Roots(Index))
                    Exit Function
                End If

                ' Queued work for this path is flagged as lost before the root state is reset. The
                ' offline report is recorded only when an error is logged.
                Globals.cQueueMgr.MarkLostPaths(Me.RelIndex, Index)
                If LogError Then
                    cMELRADEX.MELRADEX_ErrClear()
                    Globals.cSyncCommon.LogEvent(EventSeverity.ErrorWarning, EventCategory.ConnectionLost, MELRADEX_Msg(570),
                          NameSpace:=m_Roots(Index).Path, AlwaysLog:=False, ComService:=m_Roots(Index).ComServiceName, JobId:=m_RelationId, PathNum:=m_Roots(Index).PathNum, PathName:=m_Roots(Index)(False), AlertFilterId:=AlertFilter_FilterTypes.ConnectionLost)
                    m_Roots(Index).ReportedAsOffline = True
                End If
                m_Roots(Index).IsValid = False
                m_Roots(Index).Validated = False
                m_Roots(Index).NoScanSubDir = ""
                m_Roots(Index).Server.PrivilegesEnabled = 0

                ' Connections are dropped only for roots flagged after a failed journal
                ' connection.
                If AutoExit = True Then m_Roots(Index).ComService.DropConnections(dummy, True)

                ' If the job still has enough paths, the path is handed back for retry. An
                ' immediate retry is triggered only when the file connection is up and either the
                ' journal connection is up or the root does not use the journal.
                If NotEnoughPaths() = False Then
                    ' Retry this path
                    Globals.cSyncWatch.RootPathWasDropped(m_Roots(Index))
                    With m_Roots(Index).ComService
                        If .FileIOConnected = True Then
                            If .JrnlConnected = True OrElse m_Roots(Index).UseChangeJournal = False Then
                                Globals.cSyncWatch.TriggerPathRetry(m_Roots(Index))
                            End If
                        End If
                    End With

                    Exit Function
                End If
            End If

            ' From here on the path loss ends the job. The abort itself is skipped if the job is
            ' already canceling.
            InvalidatePath = True

            If Globals.cSyncCommon.SyncStatus >= SyncStsTypes.Cancel Then Exit Function

            ' This causes the Synctime data to be cleared so that any 
            ' database updates that occurred in the previous X minutes will get sent.
            Globals.JobSet.RelationAborted = True

            ' Marks the abort both for this job set and globally, cancels the job and pushes a
            ' status update before logging the abort event.
            Globals.AnyRelationAborted = True
            Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)

            Globals.cProgress.SendStatus()

            cMELRADEX.MELRADEX_ErrClear()
            Globals.cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.System, String.Format(MELRADEX_Msg(4729), Name),
                 AlwaysLog:=True, JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Abort)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Globals.cSyncCommon.LogEvent(EventSeverity.Exception, EventCategory.ShutdownSuspend, MELRADEX_Msg(6673),
                NameSpace:=m_Roots(Index).Path, AlwaysLog:=False, ComService:=m_Roots(Index).ComServiceName, JobId:=m_RelationId, PathNum:=m_Roots(Index).PathNum, PathName:=m_Roots(Index)(False), AlertFilterId:=AlertFilter_FilterTypes.Abort)
        Finally
            ' Whenever the root ends up invalid, even after an exception, the queue manager is
            ' told its agent was dropped.
            If m_Roots(Index).IsValid = False Then
                Globals.cQueueMgr.AgentDropped(m_Roots(Index).ComService.ComServerGuid)
            End If
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Function

    ''' <summary>
    ''' Waits and revalidates a root after an error. Only the listed network-style error numbers are
    ''' retried; others return False at once. Index is passed ByRef but is not changed here.
    ''' </summary>
    Public Function RetryPath(ByRef Index As Integer) As Boolean

        Dim iSave As Integer
        Dim iRetryFiles As Integer
        Dim TimeOut As Date
        ' The thread's exception is saved up front and put back when the retry fails, so the
        ' caller still sees the original error. A successful retry leaves the cleared state.
        Dim SaveThreadEx As MELRADEXException = cMELRADEX.MELRADEX_ThreadException.Clone

        Try
            ' Retry the path if possible
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RetryPath")
            ' The error number is negated before matching, so these cases stand for negative error
            ' codes. The -1023 case therefore matches an error number of 1023.
            Select Case -cMELRADEX.MELRADEXErr_Number
                Case 15, 51, 53, 54, 55, 59, 64, 67, 70, 71, 72, 240,
                    12003, 12012, 12017, 12030, 12031, 12111, -1023

                    ' For error 64, if reconnecting fails at once, the retry counter is set to its
                    ' limit so the loop below exits without waiting.
                    If cMELRADEX.MELRADEXErr_Number = -64 AndAlso m_Roots(Index).ConnectToPath() = False Then
                        iRetryFiles = RetryFileCount
                    End If

                    m_Roots(Index).PathRetries += 1
                    cMELRADEX.MELRADEX_ErrClear()
                    ' Each pass waits RetryFileWait seconds, polling for cancel every 500 ms, then
                    ' revalidates. A failed validation goes round again via Continue Do. Example:
                    ' count 3, wait 10 gives up to three 10-second waits, and the fourth pass
                    ' exceeds the count and leaves with False.
                    Do
                        iRetryFiles += 1
                        If iRetryFiles <= RetryFileCount Then
                            TimeOut = Date.UtcNow.AddSeconds(CInt(RetryFileWait))
                            Globals.cProgress.StartInitTask(MELRADEX_Msg(571))

                            Do While Date.UtcNow < TimeOut
                                cMELRADEX.MELRADEX_Sleep(500)
                                If Globals.IsJobCanceling(SyncStsTypes.Cancel) = True Then
                                    Exit Try
                                End If
                            Loop

                            ' Validation is skipped if the job reached Cancel or worse during the
                            ' wait, so the retry ends unsuccessfully.
                            If Globals.cSyncCommon.SyncStatus < SyncStsTypes.Cancel Then
                                If m_Roots(Index).ValidateRootPath(True) = False Then
                                    Continue Do
                                End If

                                RetryPath = True
                                m_Roots(Index).PathRetries = 0
                            End If
                        End If
                        Exit Do
                    Loop
                Case Else
            End Select
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Globals.cSyncCommon.LogEvent(EventSeverity.Exception, EventCategory.ServiceError, MELRADEX_Msg(6674),
                NameSpace:=m_Roots(Index).Path, AlwaysLog:=False, ComService:=m_Roots(Index).ComServiceName, JobId:=m_RelationId, PathNum:=m_Roots(Index).PathNum, PathName:=m_Roots(Index)(False), AlertFilterId:=AlertFilter_FilterTypes.Abort)
        Finally
            ' False covers both a failed retry and an error number that is not retried.
            If RetryPath = False Then
                cMELRADEX.MELRADEX_ThreadException = SaveThreadEx
            End If
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Function

    ' Ensure there are at least the minimum number of paths for the Relation to be valid
    Public Function NotEnoughPaths(Optional ByVal ForceTest As Boolean = False) As Boolean

        Dim iSave As Integer
        Dim iDestCt As Integer
        Dim RootNum As Integer
        Dim i As Integer
        Dim RuleIdx As Integer

        ' Starts False and is set True before the path checks, so any early exit from the checks
        ' reports "not enough". Only a full pass through the rules, or a SQL step check that
        ' succeeds, resets it to False.
        NotEnoughPaths = False
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".NotEnoughPaths")
            NotEnoughPaths = False
            If Rules Is Nothing Then Exit Try

            ' On an OEM server a lost connection to the primary scheduler counts as not enough
            ' paths, whatever the job's own roots look like.
            If cMELRADEX.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.OEMServer AndAlso Globals.cSyncCommon.ServerLogAgent IsNot Nothing Then
                ' Verify primary scheduler is connected.
                If Not Globals.cSyncCommon.ServerLogAgent.FileIOConnected Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Connection lost to primary Scheduler. ")
                    NotEnoughPaths = True
                    Exit Try
                End If
            End If

            ' OtherFiles runs pass without path checks unless ForceTest is given.
            If Globals.SyncObjType = SyncObjectTypes.OtherFiles AndAlso Not ForceTest Then Exit Try

            NotEnoughPaths = True

            If m_Roots.NumValidPaths = 0 Then Exit Try

            ' Each rule is checked in turn, and the first failure ends the test. A non-multi-way
            ' rule's source root must be valid before its destinations are even counted.
            For RuleIdx = 1 To Rules.Count
                ' Test for special case where all paths in Rules are valid before testing destination paths
                If Rules(RuleIdx).iSourceRoot > 0 AndAlso Rules(RuleIdx).MultiWayRule = False Then
                    If m_Roots(Rules(RuleIdx).iSourceRoot).IsValid = False Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Source path required by Rule is not valid. Rule #" & RuleIdx)
                        Exit Try
                    End If
                End If


                ' At the Backup step of a SQL job only the first rule's source root matters, and
                ' the function returns straight away. If that root is invalid while the schedule
                ' forces a differential or log backup, a full backup is requested for next time.
                If (m_RelationFlags And RelationFlags.SQLDBProtectionJob) <> 0 Then
                    If SQLNextJobStepToProcess = SQLJobStep.Backup Then
                        If m_Roots(Rules(RuleIdx).iSourceRoot).IsValid = False Then
                            If ((Globals.JobSet.SchedFlags And (SchedulesFlags.ForceDifferentialBackup Or SchedulesFlags.ForceLogBackup)) <> 0) Then
                                Globals.JobSet.ForceFullSQLBackup = True
                            End If
                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Source path is not valid for SQL backup.")
                            End If
                            Exit Try
                        Else
                            NotEnoughPaths = False
                            Exit Try
                        End If
                    End If
                End If

                ' Counts the valid destination roots of this rule. A failure reading a root leaves
                ' the function with the "not enough" result already set.
                iDestCt = 0
                For i = 1 To Rules(RuleIdx).NumDestRoots
                    RootNum = Rules(RuleIdx)(i)

                    Try
                        If m_Roots(RootNum).IsValid = True Then
                            iDestCt += 1
                        End If
                    Catch ex As Exception
                        MELRADEX_AssertErrAttach(ex)
                        Exit Function
                    End Try
                Next

                ' At the Restore step the answer is whether the first rule has at least one valid
                ' destination. Other rules are not checked.
                If (m_RelationFlags And RelationFlags.SQLDBProtectionJob) <> 0 Then
                    If SQLNextJobStepToProcess = SQLJobStep.Restore Then
                        NotEnoughPaths = (iDestCt = 0)
                        If NotEnoughPaths AndAlso cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Destination path is not valid for SQL restore.")
                        End If
                        Exit Try
                    End If
                End If


                ' Destination-only and copy rules need at least one valid destination; multi-way
                ' rules need two. Example: a multi-way rule over three roots with one invalid
                ' passes with 2, with two invalid fails with 1.
                Select Case Globals.RuleDefs(CShort(Rules(RuleIdx).Method)).Direction
                    Case RuleDefinition.SyncDirections.eDestOnly
                        If iDestCt = 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Destination only Rule has no destination paths. Rule #" & RuleIdx)
                            Exit Try
                        End If

                    Case RuleDefinition.SyncDirections.eSrcToDest
                        If iDestCt = 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Copy Rule has no destination paths. Rule #" & RuleIdx)
                            Exit Try
                        End If

                    Case RuleDefinition.SyncDirections.eMulti
                        If iDestCt < 2 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Multi-way Rule has less than 2 destination paths. Rule #" & RuleIdx)
                            Exit Try
                        End If

                End Select
            Next

            NotEnoughPaths = False

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Globals.AnyRelationAborted = True
        Finally
            ' A failing result aborts the job globally unless the call was only a test with
            ' ForceTest.
            If NotEnoughPaths AndAlso ForceTest = False Then Globals.AnyRelationAborted = True
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Function

    ''' <summary>
    ''' Tries to bring an invalid root back: reconnect its agent, rebuild its server and volume, and
    ''' revalidate it. It returns True only when the root is valid again, or already was.
    ''' </summary>
    Public Function RestorePath(ByVal Index As Integer) As Boolean
        Dim iSave As Integer
        Dim rootpath As RootPathItem
        Dim nServer As QuaroTo.MELRADEXServerItem
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RestorePath")
            rootpath = m_Roots(Index)
            ' A root without an agent server cannot be restored, and a root that is already valid
            ' succeeds without reconnecting.
            If rootpath.AgentServer Is Nothing Then Exit Function
            If rootpath.IsValid = True Then
                RestorePath = True
                Exit Function
            End If

            With rootpath.ComService
                Dim credentials As ZendaTec.MELRADEXCredentials
                ' Once the file service connection is back, the agent gets the configuration and
                ' fresh credentials before any other connection is tried.
                If .FileIOConnectToService() Then

                    ' Safe again to use the service
                    Globals.SendConfigToAgent(rootpath.ComService, rootpath.AgentServer)
                    credentials = New ZendaTec.MELRADEXCredentials
                    ' The restore-user-profile credential flag is set only for the local service
                    ' on an OEM server.
                    If cMELRADEX.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.OEMServer AndAlso rootpath.ComService Is Globals.ServiceSet.LocalServiceItem Then
                        credentials.Flags = credentials.Flags Or ZendaTec.MELRADEXCredentials.CredentialsFlags.RestoreUserProfile
                    End If

                    rootpath.ComService.FileIOSetCredentials(credentials)

                    If rootpath.ComService Is Globals.ServiceSet.LocalServiceItem Then
                        If .StatusConnectToService() = False Then
                            Exit Try
                        End If
                    End If

                    ' A root that monitors its directory must also get its journal connection
                    ' back, or the restore stops here with False.
                    If rootpath.MonitorDir Then
                        If .JrnlConnectToService() = False Then Exit Try
                    End If

                    'Re-initialize. Also re-connects to 1st-level paths
                    rootpath.FinishRootPathInit(Index, Me, rootpath.Path, rootpath.AltRootPath, rootpath.BackupRootPath, rootpath.Server, rootpath.ComService)

                    ' The root keeps its existing server object if it has one. Otherwise one is
                    ' found or added by name, and a void server ends the restore.
                    If rootpath.Server Is Nothing Then
                        nServer = Globals.ServerSet.FindOrAddServer(rootpath.RootPathInfo.ServerName, , , , rootpath.ComService, rootpath.RootPathInfo.IsURL)
                    Else
                        nServer = rootpath.Server
                    End If

                    If nServer.ServerVoid Then Exit Function

                    rootpath.Server = nServer
                    rootpath.ReparsePath()
                    ' A server with no volume list gets an empty set, and the directory is probed
                    ' once before the root's volume is added. An existing volume has HasVolumeInfo
                    ' cleared instead.
                    If rootpath.Volume Is Nothing Then
                        If rootpath.Server.Volumes Is Nothing Then
                            rootpath.Server.Volumes = New VolumeSet
                            rootpath.DirExists(cMELRADEX.MELRADEX_BackslashAtEnd(rootpath.Path))
                        End If

                        rootpath.Volume = CType(rootpath.Server.Volumes, VolumeSet).Add(m_Roots(Index))
                    Else
                        rootpath.Volume.HasVolumeInfo = False
                    End If

                    ' The root directory must be reachable before the root is marked validated and
                    ' attached to its volume.
                    If rootpath.DirExists(cMELRADEX.MELRADEX_BackslashAtEnd(rootpath.Path)) = False Then
                        Exit Function
                    End If

                    rootpath.Validated = True
                    rootpath.Volume.Attach(m_Roots(Index))

                    ' Without volume information after attaching, the restore stops with False and
                    ' the root is left unvalidated for use.
                    If rootpath.Volume.HasVolumeInfo = False Then

                        Exit Try

                    End If

                    ' Only full validation makes the root valid again and resets its retry
                    ' counter.
                    If rootpath.ValidateRootPath(True) = True Then
                        RestorePath = True
                        rootpath.PathRetries = 0
                        rootpath.IsValid = True
                    End If

                End If
            End With

        Catch EX As Exception
            MELRADEX_AssertErrAttach(EX)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try

    End Function

    ''' <summary>
    ''' Moves the folder cursor into a child of the current node, to the root for "\", or to the
    ''' root if no tree exists yet. The first-level pointer follows the cursor.
    ''' </summary>
    Public Sub StartNewSubfolder(ByVal FolderName As String, Optional ByVal TestExists As Boolean = False)

        Dim iSave As Integer

        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartNewSubfolder = " & FolderName)

            ' Names are normalized to end in a backslash. "Docs" and "Docs\" reach the same child,
            ' and "" becomes "\".
            If FolderName.EndsWith("\") = False Then FolderName = FolderName & "\"

            ' When no root node is loaded yet, the cursor is placed at the root through RootNode,
            ' whatever name was passed.
            If m_RootNode Is Nothing Then
                m_CurrentNode = Me.RootNode

            ElseIf FolderName = "\" Then
                m_CurrentNode = m_RootNode
                m_1stLevelNode = Nothing
            Else
                ' A child entered directly from the root becomes the first-level node, so
                ' FirstLevelSubfolderExists can test that top folder on each root.
                Dim IsFirstLevel As Boolean = (m_CurrentNode.ParentNodeItem Is Nothing)
                m_CurrentNode = m_CurrentNode.AddSubfolder(FolderName)
                If IsFirstLevel Then
                    m_1stLevelNode = m_CurrentNode
                End If
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
            Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)
        Finally
            ' The landing node's access time is stamped even after an error, which keeps it marked
            ' as recently used.
            m_CurrentNode.LastAccess = Date.UtcNow
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the cursor up one level. Arriving back at the root clears the first-level pointer.
    ''' Moving up within a deeper branch keeps it, because the branch's top folder is the same.
    ''' </summary>
    Public Sub StartParentSubfolder()

        Dim iSave As Integer
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartParentSubfolder")

            m_CurrentNode = m_CurrentNode.ParentNodeItem
            m_CurrentNode.LastAccess = Date.UtcNow

            If m_CurrentNode.ParentNodeItem Is Nothing Then
                m_1stLevelNode = Nothing
            End If
        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
            Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
    End Sub

    ''' <summary>
    ''' Positions the cursor on a folder given as a full path. An empty path or "\" means the root.
    ''' </summary>
    Public Sub InitSubfolder(ByVal SubFolder As String)

        Dim ScanPaths() As String
        Dim i As Integer
        Dim iSave As Integer
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InitSubfolder " & SubFolder)

            If SubFolder = "\" OrElse Len(SubFolder) = 0 Then
                StartNewSubfolder("\")
                Exit Try
            End If

            ' Ensure the node is in memory
            m_CurrentNode = NodeItem.FindNodeByNodeItemId(Me.RelIndex.ToString & "|" & SubFolder.ToUpperInvariant)
            ' A node already in memory, looked up by "RelIndex|UPPERCASE path", is used directly.
            ' Otherwise the path is rebuilt by walking down from the root one segment at a time.
            If m_CurrentNode IsNot Nothing Then
                m_CurrentNode.LastAccess = Date.UtcNow
            Else
                Me.StartNewSubfolder("\")

                ' The leading backslash is dropped before splitting, and empty segments are
                ' skipped. Example: "\Data\Reports\" gives "Data", "Reports", "", so the walk
                ' enters Data and then Reports, and Data becomes the first-level node.
                ScanPaths = Split(SubFolder.Substring(1), "\")
                For i = 0 To UBound(ScanPaths)
                    If Len(ScanPaths(i)) > 0 Then
                        Me.StartNewSubfolder(ScanPaths(i))
                    End If
                Next
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
            Globals.cSyncWatch.CancelJob(SyncStsTypes.Cancel)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try

    End Sub

    ''' <summary>
    ''' The setter stamps the access time on the new node, so assigning Nothing fails.
    ''' </summary>
    Public Property CurrentNodeItem() As NodeItem
        Get
            Return m_CurrentNode
        End Get
        Set(ByVal value As NodeItem)
            m_CurrentNode = value
            m_CurrentNode.LastAccess = Date.UtcNow
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property. Each root's existence test for the first-level folder is done once
    ''' and cached on that node.
    ''' </summary>
    Default Public ReadOnly Property FirstLevelSubfolderExists(ByVal IdxRoot As Integer) As Boolean
        Get
            ' If no Relation has no first level nodes, its because it hasn't finished its first scan.
            ' In that case; return true so that all rewinding can occur.
            If m_1stLevelNode Is Nothing Then Return True
            If m_1stLevelNode.FolderInfoByPath(IdxRoot).FolderTested = False Then
                m_1stLevelNode.FolderInfoByPath(IdxRoot).FolderTested = True
                m_1stLevelNode.FolderInfoByPath(IdxRoot).FolderExists = m_Roots(IdxRoot).DirExists(m_Roots(IdxRoot).Path & m_1stLevelNode.FullSubFolder)
            End If

            Return m_1stLevelNode.FolderInfoByPath(IdxRoot).FolderExists
        End Get
    End Property

    ''' <summary>
    ''' Same cached, once-per-root test as above, applied to the current node. Errors are recorded
    ''' and rethrown.
    ''' </summary>
    Public ReadOnly Property SubfolderExists(ByVal IdxRoot As Integer) As Boolean
        Get
            If CurrentNodeItem.FolderInfoByPath(IdxRoot).FolderTested = False Then
                Try
                    CurrentNodeItem.FolderInfoByPath(IdxRoot).FolderTested = True
                    CurrentNodeItem.FolderInfoByPath(IdxRoot).FolderExists = m_Roots(IdxRoot).DirExists(m_Roots(IdxRoot).Path & CurrentNodeItem.FullSubFolder)
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    Throw
                End Try
            End If
            Return CurrentNodeItem.FolderInfoByPath(IdxRoot).FolderExists
        End Get
    End Property

    ''' <summary>
    ''' Decides, after roots and rules are built, whether this job uses the change journal, and sets
    ''' each root's journal use to match. It can only switch journal use off, never on.
    ''' </summary>
    Public Sub SetChangeJournalUse()

        Dim iRoot As Integer
        Dim iSave As Integer
        Dim RootPathItem As RootPathItem
        Dim VolumeFound As Boolean

        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetChangeJournalUse")

            ' Rules that require scanning the whole job, or an FTP root, rule out the journal for
            ' the entire job.
            If Rules.MustScanRelation OrElse FTPPathPresent Then
                ' Determine if a change journal should be used for this Relation
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cannot use Change Journal. Rules.MustScanRelation={0}, FTPPathPresent={1}", Rules.MustScanRelation, FTPPathPresent))
                End If
                Me.UseChangeJournal = False
            End If

            If UseChangeJournal = True AndAlso Globals.SyncRunMode = SyncRunModes.RepairToday Then
                'Don't use change journal on repair close jobs
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cannot use Change Journal. SyncRunMode={0}", Globals.SyncRunMode.ToString))
                End If
                Me.UseChangeJournal = False
            End If

            ' Outside OtherFiles runs, the journal is used only when the job computes rsync
            ' deltas.
            If UseChangeJournal = True Then
                If (m_RelationFlags And RelationFlags.ComputeRsyncDeltas) = 0 AndAlso Globals.SyncObjType <> SyncObjectTypes.OtherFiles Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cannot use Change Journal. UseChangeJournals={0}, SyncObjType={1}", CBool(Flags And RelationFlags.ComputeRsyncDeltas), Globals.SyncObjType.ToString))
                    End If
                    Me.UseChangeJournal = False
                End If
            End If

            ' Each monitoring root is checked. A valid local root on NTFS or ReFS keeps the
            ' journal possible. Other monitoring roots stop monitoring and may turn the journal
            ' off for the whole job.
            If UseChangeJournal = True Then
                For iRoot = 1 To Roots.Count
                    RootPathItem = Roots(iRoot)

                    If RootPathItem.MonitorDir = True Then
                        If RootPathItem.IsValid = True Then
                            ' A root counts as local only when its agent runs on the same server
                            ' that holds the path and the path is neither UNC nor a URL.
                            If RootPathItem.ComService.ComServerNameUpper = RootPathItem.Server.ServerName.ToUpperInvariant AndAlso
                                    RootPathItem.RootPathInfo.IsUNC = False AndAlso
                                    RootPathItem.RootPathInfo.IsURL = False Then

                                ' A local root on a volume that is neither NTFS nor ReFS stops
                                ' monitoring. Any saved journal position for this job and volume
                                ' ("Jrnl.<id>.<volumeKey>") is reset to 0, so a stale position is
                                ' not reused later.
                                If RootPathItem.Volume.FileSystemType <> "NTFS" AndAlso RootPathItem.Volume.FileSystemType <> "ReFS" Then
                                    RootPathItem.MonitorDir = False
                                    ' In this local branch the UNC part of the test is always
                                    ' False, so the job-wide switch-off depends on the root having
                                    ' been configured to monitor.
                                    If RootPathItem.OriginalMonitorDir OrElse (RootPathItem.IsArchiveRoot = False AndAlso RootPathItem.RootPathInfo.IsUNC = True) Then
                                        Me.UseChangeJournal = False
                                    End If
                                    cMELRADEX.MELRADEX_ErrClear()
                                    Globals.cSyncCommon.LogEvent(EventSeverity.ErrorWarning, EventCategory.VolumeProp, String.Format(MELRADEX_Msg(6135) & MELRADEX_Msg(4747), RootPathItem.Volume.FileSystemType, RootPathItem(False)) & MELRADEX_Msg(4748),
                                         NameSpace:=RootPathItem.Path, AlwaysLog:=False, ComService:=RootPathItem.ComService.DisplayName, JobId:=m_RelationId, PathNum:=RootPathItem.PathNum, PathName:=RootPathItem(False), AlertFilterId:=AlertFilter_FilterTypes.Jrnl)
                                    With Globals.cSyncDBAccess
                                        If .ControlValueGet("Jrnl." & Me.Id.ToString & "." & RootPathItem.Volume.VolumeKey, 0L) <> 0 Then
                                            .ControlValueSet("Jrnl." & Me.Id.ToString & "." & RootPathItem.Volume.VolumeKey, 0L)
                                        End If
                                    End With
                                Else
                                    VolumeFound = True
                                End If
                            Else
                                ' Remote roots cannot monitor through a journal. If the root was
                                ' configured to monitor, or is a non-archive UNC root, the whole
                                ' job drops journal use.
                                RootPathItem.MonitorDir = False
                                If RootPathItem.OriginalMonitorDir OrElse (RootPathItem.IsArchiveRoot = False AndAlso RootPathItem.RootPathInfo.IsUNC = True) Then
                                    Me.UseChangeJournal = False
                                End If
                                ' For OtherFiles runs this is logged as an error with the abort
                                ' filter and the run is marked PartialSync. Other runs log it at
                                ' full-logging level, or diagnostic for UNC paths, with no alert
                                ' filter.
                                Dim filter As AlertFilter_FilterTypes = AlertFilter_FilterTypes.Abort
                                Dim severity As EventSeverity = EventSeverity.Error
                                If Globals.SyncObjType <> SyncObjectTypes.OtherFiles Then
                                    filter = AlertFilter_FilterTypes.AlertFilterNone
                                    severity = EventSeverity.FullLogging
                                    If RootPathItem.RootPathInfo.IsUNC = True Then
                                        severity = EventSeverity.Diagnostic
                                    End If
                                End If

                                cMELRADEX.MELRADEX_ErrClear()
                                Globals.cSyncCommon.LogEvent(severity, EventCategory.VolumeProp, String.Format(MELRADEX_Msg(4749), RootPathItem(False)) & MELRADEX_Msg(4750) & MELRADEX_Msg(4751),
                                     NameSpace:=RootPathItem.Path, AlwaysLog:=False, ComService:=RootPathItem.ComServiceName, JobId:=m_RelationId, PathNum:=RootPathItem.PathNum, PathName:=RootPathItem(False), AlertFilterId:=filter)

                                If Globals.SyncObjType = SyncObjectTypes.OtherFiles Then
                                    ' Bail now
                                    Globals.cSyncCommon.SyncStatus = SyncStsTypes.PartialSync
                                End If
                            End If
                        Else
                            ' A monitoring root that is currently invalid still counts as a
                            ' journal volume, so a temporary outage does not turn the journal off
                            ' for the job.
                            VolumeFound = True
                        End If
                    Else
                        ' A root that was configured to monitor but no longer does disables the
                        ' journal for the whole job.
                        If RootPathItem.OriginalMonitorDir = True Then
                            Me.UseChangeJournal = False
                        End If
                    End If
                Next

                ' If no root kept a usable journal volume, journal use is turned off.
                If VolumeFound = False Then
                    ' None of the roots are for an NTFS volume.
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Cannot use Change Journal because no paths specified journal use. ")
                    End If
                    Me.UseChangeJournal = False
                End If
            End If

            ' Without the journal, history depends on the multi-way rule alone, and the
            ' rsync-delta flag is removed from the job.
            If Me.UseChangeJournal = False Then
                m_SavesHistory = Rules.HasMultiWayRule
                m_RelationFlags = m_RelationFlags And Not RelationFlags.ComputeRsyncDeltas
            End If

            ' Call after possibly changing the above flag
            For iRoot = 1 To Roots.Count
                With Roots(iRoot)
                    ' Each root gets the final decision. Only monitoring roots, in a job that
                    ' still uses the journal, are marked for journal use.
                    If .MonitorDir AndAlso UseChangeJournal Then
                        .UseChangeJournal = True

                        cMELRADEX.cMELRADEXLog.InsertMsg(Roots(iRoot)(False) & " marked to use change journal.")

                        If .IsValid Then
                            Dim serviceerror As MELRADEXException = Nothing
                            ' A failed journal connection marks the root for invalidation on
                            ' connection loss. InvalidatePath later reads that mark and drops the
                            ' agent's connections.
                            If Not .ComService.JrnlConnectToService(serviceerror) Then
                                .InvalidateForConnectionLoss = True
                                If serviceerror IsNot Nothing AndAlso serviceerror.EventSeverity > EventSeverity.Diagnostic Then
                                    ' The alert filter follows severity: warnings use the
                                    ' agent-connect filter, lower levels use none, and higher
                                    ' levels keep the journal filter. Errors at or below
                                    ' diagnostic level are not logged.
                                    Dim filter As AlertFilter_FilterTypes = AlertFilter_FilterTypes.Jrnl
                                    If serviceerror.EventSeverity = EventSeverity.Warning Then
                                        filter = AlertFilter_FilterTypes.AgentConnectFailure
                                    ElseIf serviceerror.EventSeverity < EventSeverity.Warning Then
                                        filter = AlertFilter_FilterTypes.AlertFilterNone
                                    End If
                                    cMELRADEX.MELRADEX_ErrClear()
                                    Globals.cSyncCommon.LogEvent(serviceerror.EventSeverity, serviceerror.EventCategory, MELRADEXException.MELRADEX_ExceptionMessage(serviceerror),
                                         NameSpace:=.Path, AlwaysLog:=False, ComService:=.ComService.DisplayName, JobId:=m_RelationId, PathNum:=.PathNum, PathName:=Roots(iRoot)(False), AlertFilterId:=filter)
                                End If
                            End If
                        End If
                    Else
                        ' The mismatch is logged only when the job uses the journal but this root
                        ' does not monitor.
                        If UseChangeJournal AndAlso .MonitorDir = False Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cannot use Change Journal on path={0}, MonitorDir={1}", Roots(iRoot)(False), .MonitorDir))
                        End If
                        .UseChangeJournal = False
                    End If
                End With
            Next

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the next SQL step's task, or Nothing while a step is still running or the sequence
    ''' is finished. Marking a step in progress here is what keeps two steps from running at once.
    ''' </summary>
    Public Function GetNextSQLEvent() As FileTaskRequest
        Dim iSave As Integer
        Dim SQLToProcess As FileTaskRequest = Nothing
        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetNextSQLEvent")
            SyncLock m_SQLStepLock

                ' One step at a time: a running step, or no next step, means there is nothing to
                ' hand out.
                If SQLJobStepInProgress <> SQLJobStep.None Then
                    Exit Try
                ElseIf SQLNextJobStepToProcess = SQLJobStep.None Then
                    Exit Try
                ElseIf SQLNextJobStepToProcess = SQLJobStep.Backup Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Returning event for SQLBackupDb")
                    End If
                    SQLToProcess = BuildSQLFileTaskRequest(True, Nothing)
                    SQLJobStepInProgress = SQLJobStep.Backup
                ElseIf SQLNextJobStepToProcess = SQLJobStep.CopyFiles Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Returning scan to copy files for SQL staging path")
                    End If

                    ' The copy step is driven by an ordinary folder scan of the staging path. If
                    ' the job lacks the paths it needs, the whole SQL sequence is stopped and no
                    ' task is returned.
                    SQLToProcess = NodeItem.GetFolderToScan()
                    If NotEnoughPaths() Then
                        SQLToProcess = Nothing
                        SQLNextJobStepToProcess = SQLJobStep.None
                        SQLJobStepInProgress = SQLJobStep.None
                        Globals.cSyncCommon.LogEvent(EventSeverity.ErrorWarning, EventCategory.Other, MELRADEX_Msg(6675), JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Jrnl)
                    Else
                        SQLJobStepInProgress = SQLJobStep.CopyFiles
                    End If


                ElseIf SQLNextJobStepToProcess = SQLJobStep.Restore Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Returning event for SqlRestoreDb")
                    End If

                    If m_SQLDbFilesToRestore.Count = 0 Then
                        Globals.cSyncCommon.LogEvent(EventSeverity.ErrorWarning, EventCategory.Other, MELRADEX_Msg(6676) & MELRADEX_Msg(6677), JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Jrnl)
                        SQLJobStepInProgress = SQLJobStep.None
                        SQLNextJobStepToProcess = SQLJobStep.None
                    Else
                        ' Backup names start with a UTC timestamp in "yyyy-MM-dd HH-mm-ssZ" form,
                        ' so an ordinal sort puts them in creation order before the chain is
                        ' chosen.
                        m_SQLDbFilesToRestore.Sort()
                        Dim FilesToRestore As New List(Of String)
                        ' restore the most recent full backup followed by all of the log files after the fulll backup
                        Dim LastFullIndex As Integer = -1

                        ' The restore chain starts at the last full backup in sorted order.
                        ' Example: [F1 FULL, L1 LOG, F2 FULL, L2 LOG, L3 LOG] gives F2, L2, L3.
                        ' With no FULL file in the list, every file is restored.
                        For i As Integer = 0 To m_SQLDbFilesToRestore.Count - 1
                            If m_SQLDbFilesToRestore(i).Contains("UTC-FULL") Then
                                LastFullIndex = i
                            End If
                        Next

                        If LastFullIndex <> -1 Then
                            For i As Integer = LastFullIndex To m_SQLDbFilesToRestore.Count - 1
                                FilesToRestore.Add(m_SQLDbFilesToRestore(i))
                            Next
                        Else
                            FilesToRestore.AddRange(m_SQLDbFilesToRestore)
                        End If

                        SQLToProcess = BuildSQLFileTaskRequest(False, FilesToRestore)
                        SQLJobStepInProgress = SQLJobStep.Restore
                    End If

                End If
            End SyncLock

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iSave)
        End Try
        Return SQLToProcess
    End Function

    ''' <summary>
    ''' Builds one task for a SQL backup or restore. Entry 0 is the database itself. For a backup,
    ''' entry 1 is the backup file; for a restore, entries 1..N are the chosen backup files in
    ''' order.
    ''' </summary>
    Private Function BuildSQLFileTaskRequest(ForBackup As Boolean, FilesToRestore As List(Of String)) As FileTaskRequest
        Dim NewRequest As FileTaskRequest = Nothing
        Try
            ' Rule 1 is always used, and the globals set here (rule number, method, source root)
            ' are the same ones the regular file task path reads.
            Globals.ActnRuleNum = 1
            Globals.ActnMethod = Rules(1).Method


            Globals.iSrc = Rules(Globals.ActnRuleNum).iSourceRoot

            '================================ StartFileReq ===================================

            If ForBackup Then

                ' A backup needs two action entries (database and backup file). A restore needs
                ' one for the database plus one per file.
                NewRequest = New FileTaskRequest(2)
            Else
                NewRequest = New FileTaskRequest(FilesToRestore.Count + 1)
            End If

            Dim TriggerFilename As String

            With NewRequest
                .AgentCompressLevel = CompressLevel
                .ex = Nothing
                .EventTime = Date.UtcNow
                If ForBackup Then
                    .FileAction = FileTaskRequest.ActionRequests.SQLBackupDb
                Else
                    .FileAction = FileTaskRequest.ActionRequests.SQLRestoreDb
                End If
                .FileActnFlags = 0
                .FileRetriesAllowed = RetryFileCount
                .FileRetriesAttempted = 0
                .FileRetryDelay = CInt(RetryFileWait)
                .IdxRel = RelIndex
                .InQueueTable = False
                .IsFolder = Globals.DirFound
                .HasFtpActionPath = False
                .NodeItemId = ""
                .OpenRetriesAllowed = 0
                .OpenRetriesAttempted = 0
                .OpenRetryDelay = 0
                .PrimaryFileName = Roots(Globals.iSrc).SqlDbName
                .QID = Guid.NewGuid
                .RuleNum = Globals.ActnRuleNum
                .SourcePathIdx = Globals.iSrc - 1
                .Subfolder = "\"
                .TaskFinishTime = New Date(1900, 1, 2)
                .TriggerPathIdx = 1
                .WhenToProcess = Date.UtcNow

                .MaxNetLoad = Globals.JobSet.PriorityDefs.MaxNetLoad(Globals.PriorityIdx)
                .PeakBandwidth = Globals.JobSet.PriorityDefs.PeakBandwidth(Globals.PriorityIdx)
                .MaxDataBlocksize = Globals.JobSet.PriorityDefs.MaxSduSize(Globals.PriorityIdx)
                .ThreadPriority = Globals.JobSet.PriorityDefs.TaskPriority(Globals.PriorityIdx)

                ' Low-bandwidth priorities get smaller data blocks. Example: peak 500 with blocks
                ' of 65536 gives 32768; peak 100 gives 16384; peak 0 or 2000 keeps 65536.
                If .PeakBandwidth <> 0 AndAlso .PeakBandwidth <= 1024 AndAlso .MaxDataBlocksize > 32768 Then
                    .MaxDataBlocksize = 32768
                    If .PeakBandwidth <= 128 Then
                        .MaxDataBlocksize = 16384
                    End If
                End If
                .Flags = FileTaskRequest.RequestFlags.None
                If Globals.ActnRuleNum <> 0 Then
                    .OpenRetriesAllowed = Rules(Globals.ActnRuleNum).RetryBusyCount
                    .OpenRetryDelay = CInt(Rules(Globals.ActnRuleNum).RetryBusyWait)
                    ' A busy-file open retry delay below 30 seconds is raised to 30.
                    If .OpenRetryDelay < 30 Then .OpenRetryDelay = 30
                End If

            End With
            ' we change the name of the trigger file to match the name of the sql backup file.
            ' the nonsource path name is a constructed name of the sql backup file

            Dim RootCount As Integer = Roots.Count

            'go through the roots to pick up the source and target indexes
            Dim l As Integer = 1
            ' Finds the root the request acts on: the first SQL-protection source root for a
            ' backup, the first non-source root for a restore. Every action entry is filled from
            ' this same root.
            While l <= RootCount
                If ForBackup = True AndAlso Roots(l).IsSQLProtectSource = True OrElse
                        ForBackup = False AndAlso Roots(l).IsSQLProtectSource = False Then
                    Exit While
                End If
                l += 1
            End While
            TriggerFilename = ""
            ' Entry 0 is filled first and produces the trigger file name that entry 1 of a backup
            ' then uses, so entries must be built in index order.
            For FileActionIdx As Integer = 0 To NewRequest.ActionPaths.Count - 1
                Dim FileAction As ActionPath = NewRequest.ActionPaths(FileActionIdx)
                FileAction.ActionResult = ActionPath.ActionResults.NotSet

                With FileAction
                    .AgentTimeDiff = Roots(l).ComService.ServerTimeDiff
                    .ArchiveVersion = 0
                    .ArchiveVersionPrior = 0
                    If Roots(l).ComService IsNot Nothing Then
                        .ComServiceAccessName = Roots(l).ComService.AccessName
                        .ComServerName = Roots(l).ComService.ComServerName
                    End If

                    .CopyStats = New CopyStats
                    .BytesDeleted = 0
                    .FileHistFlags = Globals.Hist(l).Flags
                    .FRN = New FRN() With {.FRN1 = 0, .FRN2 = 0}
                    .Flags = ActionPath.ActionPathFlags.None
                    .FtpProperties = Me.Roots(l).FTPInfo
                    .IdxPath = FileActionIdx
                    .IsFTP = Roots(l).IsFtp
                    .IsSourcePath = l = Globals.iSrc
                    If .IsSourcePath AndAlso FileActionIdx = 0 Then
                        NewRequest.SourcePathIdx = FileActionIdx
                    End If
                    .NewFileName = ""
                    .RootIndex = l
                    .SuperOpenParams = Nothing
                    .USN = 0
                    .USNDate = New Date(1900, 1, 2)

                    If Roots(l).IsValid Then
                        .VolumeKey = Roots(l).Volume.VolumeKey.ToUpperInvariant
                    Else
                        .VolumeKey = ""
                    End If

                    .USN = 0
                    .USNDate = New Date(1900, 1, 2)


                    .FRN = New FRN() With {.FRN1 = 0, .FRN2 = 0}
                    .Flags = 0
                    .OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.NotSet
                    .RequiredPrivileges = Roots(l).Server.PrivilegesNeeded
                    .AgentReg1 = Roots(l).AgentServer.AgentReg1S
                    .AgentReg2 = Roots(l).AgentServer.AgentReg2S
                    If String.IsNullOrEmpty(NewRequest.AgentReg1) AndAlso FileAction.ActionResult = 1 AndAlso FileAction.ComServerNameUpper = NewRequest.ComServerNameUpper Then
                        NewRequest.AgentReg1 = FileAction.AgentReg1
                        NewRequest.AgentReg2 = FileAction.AgentReg2
                    End If
                    .PathUserId = Me.Roots(l).PathUserId
                    .PathPassword = Me.Roots(l).PathPassword
                    ' Entry 0 describes the database: its server goes in RootPath and the database
                    ' name in FileName. It is the source for a backup and the target for a
                    ' restore.
                    If FileActionIdx = 0 Then
                        ' set the source and target appropriately
                        .IsSQLDb = True
                        If ForBackup = True Then
                            .IsSourcePath = True
                        Else
                            .IsSourcePath = False
                        End If

                        .SQLAuthType = CInt(Roots(l).SqlAuthorizationType)
                        .RootPath = Roots(l).SqlServerName
                        .FileName = Roots(l).SqlDbName

                        ' A named SQL server marks the database entry ready (result 1). SQL login
                        ' authentication (type 1) uses the root's stored user and password.
                        If String.IsNullOrEmpty(Roots(l).SqlServerName) = False Then
                            FileAction.ActionResult = 1
                        End If
                        If .SQLAuthType = 1 Then
                            .PathUserId = Roots(l).PathUserId
                            .PathPassword = Roots(l).PathPassword
                        End If


                        If .IsSourcePath Then  'this is the sql live db
                            If ForBackup Then
                                'we have to generate a name for the backup file
                                Dim BackupType As String = "FULL"
                                .SQLBackupFileType = MELRADEXSqlBackupFileTaskTypes.Full
                                ' OverrideSQLBkupType, when it is not -1, takes precedence over
                                ' the schedule flags. Otherwise a forced differential outranks a
                                ' forced log, and FULL is the default.
                                If OverrideSQLBkupType <> -1 Then
                                    If OverrideSQLBkupType = MELRADEXSqlBackupFileTaskTypes.Differential Then
                                        .SQLBackupFileType = MELRADEXSqlBackupFileTaskTypes.Differential
                                        BackupType = "DIFF"
                                    ElseIf OverrideSQLBkupType = MELRADEXSqlBackupFileTaskTypes.Log Then
                                        .SQLBackupFileType = MELRADEXSqlBackupFileTaskTypes.Log
                                        BackupType = "LOG"
                                    End If
                                Else
                                    If Globals.JobSet.SchedFlags And SchedulesFlags.ForceDifferentialBackup Then
                                        .SQLBackupFileType = MELRADEXSqlBackupFileTaskTypes.Differential
                                        BackupType = "DIFF"
                                    ElseIf Globals.JobSet.SchedFlags And SchedulesFlags.ForceLogBackup Then
                                        .SQLBackupFileType = MELRADEXSqlBackupFileTaskTypes.Log
                                        BackupType = "LOG"
                                    End If
                                End If
                                ' Colons are replaced so the name is a legal file name. The result
                                ' looks like "yyyy-MM-dd HH-mm-ssZ UTC-FULL dbname.bak", and
                                ' GetNextSQLEvent relies on both the ordering and the "UTC-FULL"
                                ' tag.
                                Dim TimeString As String = Date.UtcNow.ToString("u")
                                TimeString = TimeString.Replace(":"c, "-"c)
                                TriggerFilename = TimeString & " UTC-" & BackupType & " " & Roots(Globals.iSrc).SqlDbName & ".bak"

                            End If
                        End If


                        ' A restore target copies its root's restore options (verify, reopen,
                        ' smart restore type, encrypt, restore all files, preserve live files)
                        ' onto the action, along with the file relocation list.
                        If .IsSourcePath = False Then
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.SQLVerifyBackup) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.VerifyBackups
                            End If
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.SQLReopenExisting) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.SQLReopenExisting
                            End If
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.SQLSmartRestoreType) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.SQLSmartRestoreType
                            End If
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.Encrypt) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.Encrypt
                            End If
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.SQLRestoreAllFiles) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.SQLRestoreAllFiles
                            End If
                            If (Roots(l).Flags And MELRADEXEnumLib.MFTEnums.RootPathFlags.SQLPreserveLiveFiles) <> 0 Then
                                .Flags = .Flags Or ActionPath.ActionPathFlags.SQLPreserveLiveFiles
                            End If
                            .SQLRelocationFiles = Roots(l).GetSqlDbFiles
                        End If


                    Else
                        'not the first file in the request
                        .RootPath = Roots(l).Path

                        ' Every file entry is marked ready. A backup writes the generated backup
                        ' name as the target; a restore reads FilesToRestore in order as sources,
                        ' offset by one because entry 0 is the database.
                        .ActionResult = 1
                        If ForBackup Then
                            .IsSourcePath = False
                            .FileName = TriggerFilename

                        Else
                            .IsSourcePath = True
                            .FileName = FilesToRestore(FileActionIdx - 1)

                        End If


                    End If
                End With
            Next

            BuildSQLFileTaskRequest = NewRequest

        Catch EX As Exception

            Throw
        End Try


    End Function

    ''' <summary>
    ''' Advances the SQL step sequence after a task finishes, using the task kind and its result.
    ''' When nothing is left and no errors occurred, it trims old backup files. It always wakes the
    ''' watcher at the end of a normal pass.
    ''' </summary>
    Public Sub SQLTaskCompleted(ByVal Request As FileTaskRequest)
        Dim iSave As Integer

        Try
            iSave = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SQLTaskCompleted")
            SyncLock m_SQLStepLock
                ' set the next job step

                ' the next step is determined by the step just completed and the results of that step

                Select Case Request.FileAction

                    Case FileTaskRequest.ActionRequests.SQLBackupDb
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SQLBackupDb request. AllFileTasksComplete={0}, SQLScanJrnlEntryComplete={1}",
                            Globals.cQueueMgr.AllTaskRequestsComplete, m_SQLScanJrnlEntryComplete), True, True)
                        ' The backup's outcome is read from entry 1, the backup file. A failure
                        ' stops the sequence and drops queued folder scans; success moves on to
                        ' copying.
                        If Request.ActionPaths(1).ActionResult <> ActionPath.ActionResults.Success Then
                            SQLNextJobStepToProcess = SQLJobStep.None
                            SQLJobStepInProgress = SQLJobStep.None
                            NodeItem.ClearFoldersToScan()
                            m_SQLBackupInError = True
                        Else
                            SQLNextJobStepToProcess = SQLJobStep.CopyFiles
                            SQLJobStepInProgress = SQLJobStep.None
                        End If


                    Case FileTaskRequest.ActionRequests.SQLRestoreDb
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SQLRestoreDb request. AllFileTasksComplete={0}, SQLScanJrnlEntryComplete={1}",
                            Globals.cQueueMgr.AllTaskRequestsComplete, m_SQLScanJrnlEntryComplete), True, True)
                        ' A restore ends the sequence either way. Only the error flag differs, and
                        ' it blocks the final trim.
                        If Request.ActionPaths(1).ActionResult <> ActionPath.ActionResults.Success Then
                            m_SQLRestoreInError = True
                        End If
                        SQLNextJobStepToProcess = SQLJobStep.None
                        SQLJobStepInProgress = SQLJobStep.None

                    Case FileTaskRequest.ActionRequests.CopyFile
                        ' With a restore requested, each successfully copied target file is queued
                        ' for restore unless it is older than the root's most recent full backup,
                        ' or is not newer than the last backup already restored, or is already in
                        ' that restored list.
                        If m_SQLRestoreRequested = True Then
                            For Each FileAction As ActionPath In Request.ActionPaths
                                If FileAction.IsSourcePath = False Then
                                    ' save the backup file name in the m_SQLDbFilesToRestore list object
                                    ' there is one list object for each cycle of sync process
                                    ' but the user will be populating the live database from the target


                                    Dim FileName As String = Request.ActionPaths(FileAction.IdxPath).FileName
                                    Dim DbInfo As MELRADEXSqlDatabase = Roots(FileAction.RootIndex).SqlDatabase
                                    If FileAction.ActionResult = ActionPath.ActionResults.Success Then
                                        Dim Skip As Boolean = False
                                        ' Names are compared as plain strings. Because they start
                                        ' with timestamps, "greater" means newer.
                                        If Roots(FileAction.RootIndex).MostRecentFullSQLBackup IsNot Nothing Then
                                            If Roots(FileAction.RootIndex).MostRecentFullSQLBackup.FileName > FileName Then
                                                Skip = True
                                            End If

                                        End If
                                        If DbInfo IsNot Nothing Then
                                            If DbInfo.BackupFileList IsNot Nothing Then
                                                If DbInfo.BackupFileList.Count <> 0 Then
                                                    If Skip = False Then
                                                        ' A file newer than the last restored backup is
                                                        ' still checked against the whole restored list,
                                                        ' case-insensitively. A file not newer is skipped
                                                        ' outright.
                                                        If DbInfo.BackupFileList.Last.BkupFileName < FileName Then
                                                            ' check that this backup file has not been already restored
                                                            For Each bkupFile In DbInfo.BackupFileList
                                                                If String.Compare(bkupFile.BkupFileName, FileName, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                                                                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Backup file {0} will not be processed as it appears it has already been restored.",
                                                                            FileName, DbInfo.BackupFileList.Last.BkupFileName))
                                                                    End If

                                                                    Skip = True
                                                                End If
                                                            Next

                                                        Else
                                                            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Backup file {0} will not be restored as it was created before the latest restored backup file {0}",
                                                                FileName, DbInfo.BackupFileList.Last.BkupFileName))
                                                            End If
                                                            Skip = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If Not Skip Then
                                            m_SQLDbFilesToRestore.Add(Request.ActionPaths(FileAction.IdxPath).FileName)
                                        End If

                                    Else
                                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error during file copy for {0}.  Restore will not be processed", FileAction.FileName))
                                        End If
                                        ' an error has occurred.  prevent restore from proceeding.  Only begin restore if all copies are successfull.
                                        m_SQLCopyInError = True
                                        ' Any failed copy cancels the restore for this run and
                                        ' sets the copy error, which also blocks the final trim.
                                        m_SQLRestoreRequested = False
                                    End If

                                End If
                            Next


                        End If

                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Copy request. AllFileTasksComplete={0}, SQLScanJrnlEntryComplete={1}",
                            Globals.cQueueMgr.AllTaskRequestsComplete, m_SQLScanJrnlEntryComplete), True, True)
                        ' The next step is chosen only after a scan or journal event has completed
                        ' and the queue manager reports every task done. Until then the copy step
                        ' stays current.
                        If m_SQLScanJrnlEntryComplete AndAlso Globals.cQueueMgr.AllTaskRequestsComplete Then
                            ' there are no other tasks to process.  Choose the next step.
                            If m_SQLRestoreRequested AndAlso Not m_SQLCopyInError Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to Restore", True, True)
                                End If

                                SQLNextJobStepToProcess = SQLJobStep.Restore
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to None", True, True)
                                End If
                                SQLNextJobStepToProcess = SQLJobStep.None
                            End If
                            SQLJobStepInProgress = SQLJobStep.None
                        End If
                    ' The triggering scan or journal event finishing is recorded first. Without
                    ' that record no copy completion can move the sequence on.
                    Case FileTaskRequest.ActionRequests.JournalEvent, FileTaskRequest.ActionRequests.ScanFolder
                        ' register a journal entry as completed.
                        m_SQLScanJrnlEntryComplete = True
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JournalEvent request. AllFileTasksComplete={0}, SQLScanJrnlEntryComplete={1}",
                            Globals.cQueueMgr.AllTaskRequestsComplete, m_SQLScanJrnlEntryComplete), True, True)
                        ' A failed scan or journal event stops the sequence, sets the copy error
                        ' and leaves without trimming or signaling the watcher.
                        If Request.ex IsNot Nothing Then
                            Globals.cSyncCommon.LogEvent(EventSeverity.ErrorWarning, EventCategory.Other, Request.ex.Message, JobId:=Id, AlertFilterId:=AlertFilter_FilterTypes.Jrnl)
                            SQLJobStepInProgress = SQLJobStep.None

                            SQLNextJobStepToProcess = SQLJobStep.None
                            m_SQLCopyInError = True
                            Exit Try
                        Else
                            ' Unlike the copy case, a restore is scheduled here only if at least
                            ' one file qualified. An empty list ends the sequence.
                            If m_SQLScanJrnlEntryComplete AndAlso Globals.cQueueMgr.AllTaskRequestsComplete Then
                                ' there are no other tasks to process.  Choose the next step.
                                If m_SQLRestoreRequested AndAlso Not m_SQLCopyInError Then
                                    ' check that there is something to restore
                                    If m_SQLDbFilesToRestore.Count <> 0 Then
                                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to Restore")
                                        End If
                                        SQLNextJobStepToProcess = SQLJobStep.Restore
                                    Else

                                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to None")
                                        End If
                                        SQLNextJobStepToProcess = SQLJobStep.None
                                    End If
                                Else
                                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to None")
                                    End If
                                    SQLNextJobStepToProcess = SQLJobStep.None
                                End If
                                SQLJobStepInProgress = SQLJobStep.None
                            End If

                        End If

                    Case Else

                        ' if the tast just completed was to Scan jounal entries(the trigger for this activity) then do the same check
                        If SQLNextJobStepToProcess = SQLJobStep.CopyFiles OrElse SQLNextJobStepToProcess = SQLJobStep.CopyFiles Then
                            ' Other task kinds can also complete the copy phase, using the same
                            ' rule as a copy completion, but only while copying is the next step.
                            If m_SQLScanJrnlEntryComplete AndAlso Globals.cQueueMgr.AllTaskRequestsComplete Then
                                ' there are no other tasks to process.  Choose the next step.
                                If m_SQLRestoreRequested AndAlso Not m_SQLCopyInError Then
                                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to Restore")
                                    End If
                                    SQLNextJobStepToProcess = SQLJobStep.Restore
                                Else
                                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Setting SQLNextJobStepToProcess to None")
                                    End If
                                    SQLNextJobStepToProcess = SQLJobStep.None
                                End If
                                SQLJobStepInProgress = SQLJobStep.None

                            End If
                        End If
                End Select

                ' The trim runs only once the sequence is idle and finished with no backup, copy
                ' or restore error.
                If SQLJobStepInProgress = SQLJobStep.None Then
                    If SQLNextJobStepToProcess = SQLJobStep.None Then
                        If m_SQLRestoreInError OrElse m_SQLCopyInError OrElse m_SQLBackupInError Then
                        Else
                            ' A non-None step is marked as running while trimming, so the pair
                            ' never reads as idle and finished in the middle of the trim.
                            SQLJobStepInProgress = SQLJobStep.Restore       ' anything other than none
                            Globals.CurJobItem.Roots.SQLProtectSourceRoot.TrimSQLBackupFiles()
                            SQLJobStepInProgress = SQLJobStep.None
                        End If
                    End If
                End If

                ' Called while still holding the step lock, so workers that wake up see the step
                ' state just written.
                Globals.cSyncWatch.SignalWorkIsReady()
            End SyncLock

        Catch EX As Exception
            AssertDebugNotify(EX)
        Finally
            ' The final step pair is logged even when an exception occurred, so the state left
            ' behind can be read in the log.
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SQLJobStepInProgress={0}, SQLNextJobStepToProcess={1}", SQLJobStepInProgress, SQLNextJobStepToProcess), True, True)
            cMELRADEX.MELRADEX_RoutinePop(iSave)

        End Try

    End Sub

End Class
