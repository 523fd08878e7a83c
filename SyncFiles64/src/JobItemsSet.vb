' Coordinates one run of a schedule, real-time monitor or stand-alone relation. InitializeRelSet
' reads the schedule or relation records, applies logging and tracing options, resolves the
' ordered relation ids and loads JobItem objects into a 1-based slot array, then runs any start
' script. Callers then walk the relations through NextRelationToProcess and Item, which close the
' previous slot and load the next one on demand, while byte counters such as SourceBytes and
' DeltaModeBytes accumulate. Completed ends the run: it writes the last interval's statistics,
' disposes the relations, runs the end script by error threshold, reschedules, writes the closing
' log and alert records, and finally calls Destructor. Much state is shared through unqualified
' names such as CurJobItem, SyncRunMode and cSyncCommon.ScheduleId; database tables are serialized
' by the reentrant cSyncCommon.LockTables mutex, while relation slot writes use LockJobList.
Imports System.IO
Imports SyncCommonLib.SyncCommon
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra
Imports System.Threading
Imports MELRADEXDBLib4
Imports MELRADEXWPFLib
Imports System.Text
Imports SyncQMgrLib
Imports SyncCommonLib
Imports ValriRiaLib

''' <summary>
''' Implements IDisposable so that Dispose can remove job log rows, reset the schedule status of a
''' backup, tear down the relations and stop journaling on the agents before the object is dropped.
''' </summary>
Class JobItemsSet
    Implements IDisposable

    Private Const ModuleName As String = "JobItemsSet"

    ''' <summary>
    ''' Describes one start or end script as read by LoadScripts. Path holds the whole trimmed
    ''' command text. Wait is in seconds: RunScript multiplies it by 1000 for a local start script
    ''' and forwards it unchanged to remote agents. IsRemote sends the script to agents instead of
    ''' running it on this machine.
    ''' </summary>
    Private Class ScriptData
        Public Property Path As String
        Public Property Name As String
        Public Property Wait As Double
        Public Property IsRemote As Boolean
        Public Property IsStartScript As Boolean
    End Class

    ''' <summary>
    ''' Both fields stay Nothing when the schedule has no text for that event, or when LoadScripts
    ''' skips the current run mode; RunStartScript and RunEndScript then do nothing.
    ''' </summary>
    Private m_ScriptStart As ScriptData
    Private m_ScriptEnd As ScriptData

    ''' <summary>
    ''' Relations are held in slots 1 to m_NumRelItems. Because ReDim m_RelItems(n) creates n+1
    ''' elements, slot 0 is never used. A slot is Nothing until its relation is loaded, and it
    ''' becomes Nothing again after CloseRelation or Destructor.
    ''' </summary>
    Private m_RelItems() As JobItem

    ''' <summary>
    ''' Relation ids are kept in job-step order and indexed from 0, so the id at m_RelationIds(i)
    ''' belongs in slot i+1. Item and FindRelIndexFromId both rely on this offset of one.
    ''' </summary>
    Private m_RelationIds As New List(Of Integer)
    Private m_NumRelItems As Integer
    Private m_Initialized As Boolean
    ''' <summary>
    ''' The sign chooses the rule used in Completed. A negative value -n runs the end script when
    ''' the highest script error level is at least n. A zero or positive n runs it when that level
    ''' is at most n.
    ''' </summary>
    Private m_MaxErrorForScript As Integer

    ''' <summary>
    ''' Slot of the relation being processed. -1 means InitializeRelSet has not set it, and 0 means
    ''' the end of the set has been reached.
    ''' </summary>
    Private m_ActiveRelIdx As Integer = -1

    ''' <summary>
    ''' Guards the writes to m_RelItems slots and RelationNames made by Item, CloseRelation and
    ''' Destructor. A System.Threading.Mutex is owned by a thread, so the thread that waited on it
    ''' must be the one that releases it.
    ''' </summary>
    Public LockJobList As New Mutex(False)

    Public Name As String
    Public RelationAborted As Boolean
    Public DefFilterFileSize As Long ' copied from schedule
    Public PriorityDefs As PriorityDefinitions
    Public MonitorDefIndex As Integer
    Public FTPPathInJob As Boolean

    ''' <summary>
    ''' A new row built in the constructor that is not added to the Alerts table.
    ''' ProcessClosingLogEntries appends statistics lines to its Message and passes it to WriteAlert
    ''' only when that message is non-empty.
    ''' </summary>
    Public Property EOJAlertRecord As SyncDBLib.DBTables.AlertsRow
    ''' <summary>
    ''' Setting the flags also switches the global product id. IsVersioningJob takes precedence over
    ''' IsCloudSync when both bits are set. With neither bit set, the product id keeps its earlier
    ''' value.
    ''' </summary>
    Public Property SchedFlags As SchedulesFlags
        Get
            Return _SchedFlags
        End Get
        Set(ByVal value As SchedulesFlags)
            _SchedFlags = value
            If (_SchedFlags And SchedulesFlags.IsVersioningJob) <> 0 Then
                cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MELRADEXProduct_AFP
            ElseIf (_SchedFlags And SchedulesFlags.IsCloudSync) <> 0 Then
                cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.CloudSync
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the WriteFileStats bit is set. It follows whatever flags were last assigned,
    ''' including the zero that InitializeRelSet assigns for a stand-alone relation.
    ''' </summary>
    Public ReadOnly Property WriteFileStatistics As Boolean
        Get
            Return ((SchedFlags And SchedulesFlags.WriteFileStats) <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Run counters updated outside this class. ProcessClosingLogEntries reports NumFullScans plus
    ''' NumSubfolderScans for monitors.
    ''' </summary>
    Public NumJrnlProcessed As Integer
    Public NumJrnlSkipped As Integer
    Public NumFullScans As Integer
    Public NumSubfolderScans As Integer
    Public NumFolderScans As Integer
    Public NumFileRetriesQueued As Integer
    Public NumQueuedMustProcess As Integer

    ''' <summary>
    ''' Byte counters added to during the run. WriteStatistics stores them in JobStatistics rows,
    ''' and LogBetweenIntervals resets them to 0 after an interval when ClearStats is True.
    ''' </summary>
    Public BytesDeleted As Long
    Public SourceBytes As Long          ' Actual source file bytes (unmodified).
    Public SourceBytesForDelta As Long
    Public LocalDeltaBytes As Long      ' All source bytes if not using delta
    Public DeltaModeBytes As Long       ' Bandwidth if delta is used
    Public BytesTransmitted As Long     ' Number of bytes transmitted on the network by the agent(s).

    ''' <summary>
    ''' Maps relation id to relation name for each loaded relation. It is filled with
    ''' Dictionary.Add, which throws if the same id is added twice.
    ''' </summary>
    Public RelationNames As New Dictionary(Of Integer, String)

    Private _SchedFlags As SchedulesFlags

    ''' <summary>
    ''' Returns 1, 2, 3 and so on, on successive reads. A Static local in an instance member is kept
    ''' per object, so each JobItemsSet numbers its statistics rows from 1. Merely reading the
    ''' property uses up a number.
    ''' </summary>
    Public ReadOnly Property NextJobStatisticsEventId As Integer
        Get
            Static jobStatisticsEventId As Integer

            jobStatisticsEventId += 1

            Return jobStatisticsEventId
        End Get
    End Property

    Private _ForceFullSQLBackup As Boolean
    ''' <summary>
    ''' Read only when rescheduling under the Cloud product category, where the value is passed to
    ''' RescheduleSQL.
    ''' </summary>
    Public Property ForceFullSQLBackup As Boolean
        Get
            Return _ForceFullSQLBackup
        End Get
        Set(ByVal value As Boolean)
            _ForceFullSQLBackup = value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the set for a run and returns True only when every step reaches the end. An
    ''' exception, a failed stand-alone relation load, or a monitor relation without monitored paths
    ''' leaves the default False. Id is a relation id when SyncObjType is RelationProcess, and a
    ''' schedule id otherwise. JobRequestedTracing comes back True when the schedule asks for a job
    ''' trace. LockStream is handed to the loaded relation only in the stand-alone relation case.
    ''' </summary>
    Friend Function InitializeRelSet(ByVal Id As Integer, ByVal LoadRelation As Boolean,
                                     Optional ByRef JobRequestedTracing As Boolean = False,
                                     Optional ByVal LockStream As FileStream = Nothing) As Boolean

        ' Kept per instance. After the first uninitialized call has done the progress task, the
        ' monitor flag setup and the queue table preparation, later such calls jump over that
        ' block to PostLogging.
        Static AlreadyLogged As Boolean
        Dim DbSchedRecord As SyncDBLib.DBTables.SchedulesRow = Nothing
        Dim RelRootsRecord As SyncDBLib.DBTables.RelationRootsRow = Nothing
        Dim rl_InitializeRelSet As Integer
        Dim RelCount As Integer
        Dim WasInitialized As Boolean

        Try
            ' Each routine in this class pushes its name on the MELRADEX routine stack and pops
            ' the returned handle in Finally, so the stack stays balanced when an exception leaves
            ' the method.
            rl_InitializeRelSet = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.InitializeRelSet", -2)

            ' Captured before Destructor below clears m_Initialized, so the later branches still
            ' know whether an already loaded set is being initialized again.
            WasInitialized = m_Initialized
            JobRequestedTracing = False
            ' The end-of-job alert row carries the id passed in, whether that id is a schedule id
            ' or a relation id.
            EOJAlertRecord.ScheduleId = Id

            ' Interrupt and History runs both continue as Interrupt and are treated as a first
            ' initialization. They do not call Destructor, so the relation slots already loaded
            ' are kept; this is why the Interrupt branch further down can read m_RelItems(1)
            ' without reloading it.
            If SyncRunMode = SyncRunModes.Interrupt OrElse SyncRunMode = SyncRunModes.History Then
                SyncRunMode = SyncRunModes.Interrupt
                WasInitialized = False

            ElseIf m_NumRelItems > 0 Then
                ' When a loaded set is initialized again, Destructor first disposes its relations,
                ' resets the schedule's busy status and releases the schedule lock file.
                Destructor()

            End If

            CurJobItem = Nothing

            If Not WasInitialized Then
                'Otherwise leave DailyTermTime set to value from Job Package.
                DailyTermTime = #8/15/2089#

                If AlreadyLogged Then
                    GoTo PostLogging
                End If

                cProgress.StartInitTask(MELRADEX_Msg(658), True, True)

                ' For a real-time monitor, the flags are assigned at this point. The property
                ' setter then picks the product id, and an exclusive FTP lock controller is
                ' created before any relation is loaded.
                If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor Then
                    DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
                    If DbSchedRecord Is Nothing Then
                        Throw New ApplicationException(String.Format(MELRADEX_Msg(574),
                                                cSyncCommon.ScheduleId))
                    End If

                    SchedFlags = DbSchedRecord.Flags

                    If (SchedFlags And SchedulesFlags.ExclusiveFTPLock) <> 0 Then
                        g_LockingController = New LockingController()
                        cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or
                                                       ZendaTec.StatusPackage.StatusPkg_Flags.ExclusiveFTPLock
                    End If
                End If

                'Optimize the queue.
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Queue, False, True, "")

                ' Caps the queue sub-path column length at 65536. A larger schema length is
                ' lowered; a smaller one is left unchanged.
                If cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength > 65536 Then
                    cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength = 65536
                End If

                AlreadyLogged = True
PostLogging:

            Else
                ' On re-initialization, the tables are reloaded instead of repeating the one-time
                ' setup above.
                Call LoadDBTables()
                If SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.Interrupt AndAlso
                    SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RelationProcess Then
                    LogJobStart(Id)
                End If
            End If

            ' Stand-alone relation: the name comes from RelationRoots, and the flags and the file
            ' size filter are cleared, so no schedule flag such as WriteFileStats applies to it.
            If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RelationProcess Then
                RelRootsRecord = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(Id)
                If RelRootsRecord Is Nothing Then
                    cMELRADEX.MELRADEX_ErrAttach(1009, MELRADEX_Msg(572, CStr(Id)), True, False, -1, False, 0, 0, Nothing, "")
                    cMELRADEX.MELRADEX_ErrRaise()
                End If

                Name = RelRootsRecord.RelationName
                SchedFlags = CType(0, SchedulesFlags)
                DefFilterFileSize = 0

                cMELRADEX.cMELRADEXLog.InsertMsg("Initializing stand-alone Job=" & Name, True, True)

                'Until we complete writing to history
                ' this is start time actually
                Call cMELRADEX.cMELRADEXLog.InsertMsg("Starting Job: " & Name, True, True)

            Else
                ' Schedule or monitor: the record is looked up by cSyncCommon.ScheduleId rather
                ' than by Id, so that value must already hold the schedule id when this method is
                ' called.
                DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
                If DbSchedRecord Is Nothing Then
                    cMELRADEX.MELRADEX_ErrAttach(1009, MELRADEX_Msg(574, CStr(cSyncCommon.ScheduleId)), True, False, -1, False, 0, 0, Nothing, "")
                    cMELRADEX.MELRADEX_ErrRaise()
                End If

                ' Each logging flag only adds bits to ServiceSet.LogDetailLevel with Or, and none
                ' of them clears a bit, so detail levels switched on earlier in the same process
                ' stay on.
                If (DbSchedRecord.Flags And SchedulesFlags.LogDetailReqJobInitialization) <> 0 Then
                    'Starting on a new schedule/monitor.
                    ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_JOBDEBUG
                End If

                If (DbSchedRecord.Flags And SchedulesFlags.LogDETimers) <> 0 Then
                    ServiceSet.LogDetailLevel =
                              ServiceSet.LogDetailLevel Or
                              MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_EXPLORER_TIMERS Or
                              MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_ENUMERATION Or
                              MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_UPDATE_QUEUE
                End If

                If (DbSchedRecord.Flags And SchedulesFlags.LogDESql) <> 0 Then
                    ServiceSet.LogDetailLevel =
                              ServiceSet.LogDetailLevel Or
                              MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_DB_TIMERS
                End If

                If (DbSchedRecord.Flags And SchedulesFlags.LogRTStarts) <> 0 Then
                    ServiceSet.LogDetailLevel =
                              ServiceSet.LogDetailLevel Or
                              MELRADEXEnums.LogDetailLevels.DEBUG_FLAG_INITINFO
                    cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                End If

                ' The accumulated level is copied to the log only after all four flag checks have
                ' run.
                cMELRADEX.cMELRADEXLog.DetailLevel = ServiceSet.LogDetailLevel

                ' The log folder is changed only under these conditions: the product category is
                ' not LetUsers, and the schedule names a folder that is not a lone backslash and
                ' differs from the current folder when compared case-insensitively.
                If Not (cMELRADEX.ProductCategory = ProductCategories.LetUsers) AndAlso
                   Len(DbSchedRecord.LogPath) > 0 AndAlso
                    DbSchedRecord.LogPath.ToUpperInvariant <> cMELRADEX.cMELRADEXLog.LogFolder.ToUpperInvariant AndAlso
                    DbSchedRecord.LogPath <> "\" Then
                    'See if we need to restart logging.
                    If cMELRADEX.cMELRADEXLog.LogIsOpen AndAlso
                        Not cMELRADEX.MELRADEX_BackslashAtEnd(cMELRADEX.cMELRADEXLog.LogFolder, "\").Equals(
                                cMELRADEX.MELRADEX_BackslashAtEnd(DbSchedRecord.LogPath, "\"), StringComparison.InvariantCultureIgnoreCase) Then
                        'Yes, log path has changed. Close non-temp log stream and start new one.
                        Dim oldPath As String = cMELRADEX.cMELRADEXLog.LogFolder & ""

                        ' An open log is stopped, pointed at the schedule's folder and started
                        ' again, so later entries go to the new place. The old path is written
                        ' into the new log so the move can be traced.
                        cMELRADEX.cMELRADEXLog.LogStop()
                        cMELRADEX.cMELRADEXLog.LogFolder = DbSchedRecord.LogPath
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        cMELRADEX.cMELRADEXLog.InsertMsg("Trace restarted because location changed from path=" &
                                               oldPath, True, True)
                    Else
                        'No, just a format change.
                        cMELRADEX.cMELRADEXLog.LogFolder = DbSchedRecord.LogPath
                    End If
                End If

                ' A zero or negative value in the schedule keeps the current event filter and
                ' event log level.
                If DbSchedRecord.LoggingLevel > 0 Then cSyncCommon.LogEventFilter = DbSchedRecord.LoggingLevel
                If DbSchedRecord.EventLogLevel > 0 Then cSyncCommon.NTLogLevel = DbSchedRecord.EventLogLevel

                ' A job trace starts the log. With TraceRotate, 1000 is passed as the third
                ' argument instead of 0.
                If (DbSchedRecord.Flags And SchedulesFlags.TraceJob) <> 0 Then
                    'Starting on a new schedule/monitor.
                    JobRequestedTracing = True

                    If (DbSchedRecord.Flags And SchedulesFlags.TraceRotate) <> 0 Then
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                    Else
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                    End If

                End If

                ' TraceRotate applies to the IO trace and to the journal trace in the same way: it
                ' picks a rotating file, and otherwise a single file is used.
                If (DbSchedRecord.Flags And SchedulesFlags.TraceIOData) <> 0 Then
                    'Starting on a new schedule/monitor.
                    If (DbSchedRecord.Flags And SchedulesFlags.TraceRotate) <> 0 Then
                        ServiceSet.TraceIOJob = ZendaTec.RequestTrace.RequestTypes.TraceToRotatingFile
                    Else
                        ServiceSet.TraceIOJob = ZendaTec.RequestTrace.RequestTypes.TraceToSingleFile
                    End If
                End If

                ' LogDetLockDriv takes precedence. When it is set, the TraceDriver flag is not
                ' examined at all.
                If (DbSchedRecord.Flags And SchedulesFlags.LogDetLockDriv) <> 0 Then
                    'Starting on a new schedule/monitor.
                    ServiceSet.TraceLockDriver = True
                ElseIf (DbSchedRecord.Flags And SchedulesFlags.TraceDriver) <> 0 Then
                    'Starting on a new schedule/monitor.
                    If (DbSchedRecord.Flags And SchedulesFlags.TraceRotate) <> 0 Then
                        ServiceSet.TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.TraceToRotatingFile
                    Else
                        ServiceSet.TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.TraceToSingleFile
                    End If
                End If

                cMELRADEX.cMELRADEXLog.InsertMsg("Command line: " & Command(), True, True)

                If cAdoNet.IsJet Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Jet Database with JetPath=" & cAdoNet.JetPath, True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg("SQL Database with SQLDBName=" & cAdoNet.SQLDBName &
                               ", SQLServerName=" & cAdoNet.SQLServerName &
                               ", IsSqlServer2005=" & cAdoNet.IsSqlServer2005, True, True)
                End If

                ' Values copied from the schedule record. SchedPriorityIdx holds the priority id
                ' at this point; it is turned into an index after PriorityDefs is loaded further
                ' down.
                cSyncCommon.SchedLastStarted = DbSchedRecord.LastStarted
                SchedPriorityIdx = DbSchedRecord.PriorityId
                Name = DbSchedRecord.ScheduleName
                SchedFlags = DbSchedRecord.Flags
                m_MaxErrorForScript = DbSchedRecord.MaxErrorForScript
                DefFilterFileSize = Convert.ToInt64(DbSchedRecord.FilterFileSize)

                PathRetryWait = DbSchedRecord.RetryWait
                ' A zero retry wait in the schedule becomes 300.
                If PathRetryWait = 0 Then PathRetryWait = 300

                If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Initializing Real-Time Monitor=" & Name, True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg("Initializing Schedule=" & Name, True, True)
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("PriorityId={0}, SchedFlags={1}", SchedPriorityIdx, SchedFlags), True, True)
                End If

                ' When a monitor is initialized again, the schedule table is refilled so that any
                ' status change made since the last load is seen.
                If WasInitialized Then
                    If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor Then
                        Call cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                        DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
                        If DbSchedRecord Is Nothing Then
                            Throw New ApplicationException(String.Format(MELRADEX_Msg(574), cSyncCommon.ScheduleId))
                        End If

                        'Make sure somebody hasn't canceled this thing.
                        Select Case DbSchedRecord.Status
                            ' Hold: the job is sent back to the queue and canceled with
                            ' REQUIREMENT_FAILED. This method does not return at this point and
                            ' continues with the steps below.
                            Case MonitorStatuses.Hold
                                ReturnToQueue = True
                                ReturnToQueueRetryReason = EventCategory.Request_47
                                ReturnToQueueReason = String.Format(MELRADEX_Msg(4752),
                                                            SyncObjTypeName)

                                cSyncWatch.CancelJob(SyncStsTypes.REQUIREMENT_FAILED)

                            Case MonitorStatuses.Modified
                                ' Modified: the status moves to Initializing, is saved, and the
                                ' changed record is sent out through SendRecScheduleChanged.
                                DbSchedRecord.Status = MonitorStatuses.Initializing

                                cMELRADEX.cMELRADEXLog.InsertMsg("Schedule/Real-Time Monitor Status=" & DbSchedRecord.Status, True, True)

                                Call cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                                Call cProgress.SendRecScheduleChanged(DbSchedRecord)
                        End Select
                    End If

                Else
                    CancelCopiesAtIntervalEnd = (DbSchedRecord.Flags And SchedulesFlags.CancelCopiesAtEndOfInterval) <> 0

                    If (DbSchedRecord.Flags And SchedulesFlags.UseDailyTermTime) <> 0 Then
                        ' Termination is today's date plus the schedule's time of day. Example: a
                        ' termination of 18:00 checked at 19:00 gives 18:00 today, which is
                        ' already past, so one day is added.
                        DailyTermTime = Today.AddSeconds(DbSchedRecord.Terminate.TimeOfDay.TotalSeconds)

                        If DailyTermTime <= Now Then
                            DailyTermTime = DailyTermTime.AddDays(1)
                        End If
                    End If

                    If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor Then
                        ' On its first initialization, a real-time monitor logs its start here
                        ' with no relation id (-1).
                        LogJobStart(-1)
                    End If
                End If
            End If

            If cSyncCommon.ExecId = 0 Then
                'Make sure a timer cannot pop and do a No Schedule Record message
                cMELRADEX.MELRADEX_ErrAttach(1009,
                              MELRADEX_Msg(574, CStr(Id)),
                              True, False, -1, False, 0, 0, Nothing, "")
                cMELRADEX.MELRADEX_ErrRaise()
            End If

            ' Job progress tracking starts before any relation is loaded.
            cProgress.StartJob()

            ' Interrupt resumes with the relation already held in slot 1. The relation ids,
            ' priorities, scripts and server list are not rebuilt.
            If SyncRunMode = SyncRunModes.Interrupt Then
                CurJobItem = m_RelItems(1)
                m_ActiveRelIdx = 1

                cMELRADEX.cMELRADEXLog.InsertMsg("Starting Job: " & Name, True, True)

                If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RelationProcess Then
                    LogJobStart(CurJobItem.Id)
                Else
                    LogJobStart(-1)
                End If

                'no need to rebuild events that should be there
            Else
                ' Priority ids are mapped to an index, so SchedPriorityIdx holds an id before this
                ' line and an index after it.
                PriorityDefs = New PriorityDefinitions
                PriorityDefs.Initialize()
                SchedPriorityIdx = PriorityDefs.IdToIndex(SchedPriorityIdx)

                Call LoadScripts()

                cProgress.StartInitTask(MELRADEX_Msg(3762), True, True)

                'Close cnxn because query retrieving jobs from schedules can take a long time.
                'Connection will automatically reopen next call to cAdoNet.Connection.
                cAdoNet.CloseDB(False)

                Dim searchJobDefinitions() As SyncDBLib.DBTables.JobDefinitionsRow = Nothing

                ' Stand-alone relation: a ScheduleId of -1 means there is no schedule, and the set
                ' has exactly one slot. Later checks for ScheduleId > 0, such as those in
                ' Destructor and MaxPaths, then take their no-schedule paths.
                If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RelationProcess Then
                    cSyncCommon.ScheduleId = -1
                    m_NumRelItems = 1

                    ReDim m_RelItems(m_NumRelItems)
                    m_RelationIds.Add(Id)

                Else
                    cSyncCommon.ScheduleId = Id
                    ' For schedules, m_ActiveRelIdx starts at 1. The first call to
                    ' NextRelationToProcess closes slot 1 and moves on from there.
                    m_ActiveRelIdx = 1

                    cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)

                    ' Job definitions of this schedule sorted by JobStep. The slot count equals
                    ' the number of definitions, so a schedule with steps 10, 20 and 30 gets slots
                    ' 1 to 3 in that order.
                    searchJobDefinitions = (From j In cSyncDBAccess.Tables.JobDefinitions
                                            Where j.ScheduleId = cSyncCommon.ScheduleId
                                            Order By j.JobStep
                                            Select j).ToArray()

                    m_NumRelItems = searchJobDefinitions.Length

                    ReDim m_RelItems(m_NumRelItems)

                    ' Sorted by JobStep again, giving the same order as the query, so
                    ' m_RelationIds(0) is the relation of the lowest step.
                    For Each JobDefRec In searchJobDefinitions.OrderBy(Function(fn) (fn.JobStep))
                        m_RelationIds.Add(JobDefRec.RelationId)
                    Next
                End If

                'Which servers need a ComConfig record.
                Dim aryAgentId As List(Of Integer) =
                    (From r In cSyncDBAccess.Tables.RootPaths
                     Where m_RelationIds.Contains(r.RelationId)
                     Select r.AgentId).Distinct().ToList()

                'Add new servers to the server list.
                For Each sId In aryAgentId
                    ' ServerSet is indexed by the agent id taken from RootPaths. Machine names are
                    ' compared in upper case.
                    Dim machNameUC = ServerSet(sId).ServerName.ToUpperInvariant

                    ' Only remote machines that are not yet in the global list get a config
                    ' record, so repeated initializations do not add duplicates.
                    If machNameUC <> MachineName.LocalMachine.ComputerNameUpper AndAlso
                        Not g_ServerNameList.Contains(machNameUC) Then

                        g_ServerNameList.Add(machNameUC)

                        ServiceConfig.FindOrCreateServiceConfig(machNameUC, "",
                                                                 MFTEnums.AgentConfig_Flags.ConfigServerRecord,
                                                                 MFTEnums.BindingTypes.NetPipe,
                                                                 MFTEnums.EncryptionTypes.Unspecified, 0, 0)
                    End If
                Next

                ' Once the list holds any name, the local machine is added as well and gets its
                ' own config record.
                If g_ServerNameList.Count > 0 AndAlso
                    Not g_ServerNameList.Contains(DorleTra.MachineName.LocalMachine.ComputerNameUpper) Then

                    g_ServerNameList.Add(MachineName.LocalMachine.ComputerNameUpper)

                    ServiceConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerNameUpper, "",
                                                             MFTEnums.AgentConfig_Flags.ConfigServerRecord,
                                                             MFTEnums.BindingTypes.NetPipe,
                                                             MFTEnums.EncryptionTypes.Unspecified, 0, 0)
                End If

                If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RelationProcess Then
                    ' The stand-alone relation logs its start with its own id before it is loaded.
                    LogJobStart(Id)

                    If LoadRelation Then
                        m_ActiveRelIdx = 1

                        Dim relJob As New JobItem

                        ' A failed load leaves CurJobItem as Nothing and exits the Try, so
                        ' m_Initialized is not set and the function returns False.
                        If Not relJob.InitializeRelation(Me, Id, 1, AdjTime) Then
                            CurJobItem = Nothing
                            Exit Try
                        End If

                        ' The table lock is held while the slot and RelationNames are written
                        ' here. The Item property guards the same writes with LockJobList instead.
                        cSyncCommon.LockTables.WaitOne()

                        m_RelItems(1) = relJob
                        RelationNames.Add(relJob.Id, relJob.Name)

                        cSyncCommon.LockTables.ReleaseMutex()

                        CurJobItem = m_RelItems(1)
                        ' The lock file stream passed by the caller is handed to the loaded
                        ' relation.
                        CurJobItem.LockStream = LockStream
                    End If

                Else
                    ' RelCount is the slot number. It starts at 1 and follows the definitions in
                    ' JobStep order.
                    RelCount = 1

                    For Each JobDefRec In searchJobDefinitions.OrderBy(Function(fn) (fn.JobStep))
                        RelRootsRecord = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(JobDefRec.RelationId)

                        ' A backup schedule logs its start once, before the first relation. The
                        ' relation id is passed only when the schedule has a single job
                        ' definition; otherwise -1 is passed.
                        If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.Backup AndAlso
                          RelCount = 1 Then
                            Dim nxtScheduleId As Integer = -1

                            If searchJobDefinitions.Count = 1 Then
                                nxtScheduleId = RelRootsRecord.RelationId
                            End If

                            LogJobStart(nxtScheduleId)
                        End If

                        ' Without LoadRelation, the slots stay Nothing. The relations are loaded
                        ' later through Item with InitNewRel set.
                        If LoadRelation Then
                            Dim relJob As New JobItem

                            ' A relation that fails to load is skipped and its slot stays Nothing.
                            ' Continue For also skips the RelCount increment at the end of the
                            ' loop, so the next definition is loaded into the same slot number.
                            If Not relJob.InitializeRelation(Me, RelRootsRecord.RelationId, RelCount, AdjTime) Then
                                Continue For
                            End If

                            cSyncCommon.LockTables.WaitOne()

                            m_RelItems(RelCount) = relJob
                            RelationNames.Add(relJob.Id, relJob.Name)

                            cSyncCommon.LockTables.ReleaseMutex()

                            ' A monitor relation with no monitored paths ends initialization: a
                            ' critical event is logged, the job is canceled, and Exit Try makes
                            ' the function return False.
                            If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor AndAlso
                                cSyncCommon.NumPathsMonitoredByRelation(RelRootsRecord.RelationId) = 0 Then

                                cMELRADEX.MELRADEX_ErrClear()
                                cSyncCommon.LogEvent(EventSeverity.Critical,
                                                     EventCategory.Alerts_13,
                                                     String.Format(MELRADEX_Msg(4753),
                                                                   m_RelItems(RelCount).Name),
                                                     #1/1/1900#, "", True, "", False, 0, 0,
                                                     m_RelItems(RelCount).Id, False, True, -1, -1, 0, "", 1)

                                cSyncWatch.CancelJob(SyncStsTypes.REQUIREMENT_FAILED)

                                'We have no work.
                                Exit Try
                            End If
                        End If

                        RelCount += 1
                    Next

                End If

            End If

            ' The progress step count is the number of relation slots.
            cProgress.StepCount = m_NumRelItems
            cProgress.StartInitTask(MELRADEX_Msg(658), False, True)

            cSyncCommon.cAlertMessage.LoadAlertFilters(m_RelationIds)

            ' Builds a comma list, such as 4,7,9 for ids 4, 7 and 9. A comma is added only before
            ' the second and later ids.
            Dim strRelIds As New StringBuilder(128)

            For Each RelId In m_RelationIds
                If strRelIds.Length > 0 Then strRelIds.Append(","c)

                strRelIds.Append(RelId.ToString)
            Next

            'Increase speed by only updating records associated
            ' with this schedule or relation.
            cSyncDBAccess.SetSelectCommandText(cSyncDBAccess.Tables.RelationRoots,
                                               "Select * from RelationRoots where RelationId in (" & strRelIds.ToString & ")")

            ' A preview run gets a TrialRun object, which Destructor later disposes.
            If SyncRunMode = SyncRunModes.PreviewRun Then cTrialRun = New TrialRun()

            'The Restart Job, does not run the start script
            ' since we are picking up where we left off.
            If (m_ScriptStart IsNot Nothing) And Not WasInitialized And Not (SyncObjType = SyncObjectTypes.RealtimeMonitor) Then
                RunScript(m_ScriptStart)
            End If

            ' Set only after every earlier step has succeeded, and the return value is taken from
            ' it.
            m_Initialized = True

            InitializeRelSet = m_Initialized

            'Tell the GUI which machines the jobs are on.
            cProgress.BuildOfflinePathsMsg()

        Catch ex As Exception
            ' Any exception is recorded and logged as a failure event naming the object type. The
            ' function then returns its default, False.
            MELRADEX_AssertErrAttach(ex, "", "")
            cSyncCommon.LogEvent(EventSeverity.Failure,
                        EventCategory.Queue_11, String.Format(MELRADEX_Msg(4754),
                                                SyncObjTypeName),
                        #1/1/1900#, "", False, "", False, 0, 0, -1, False, False, -1, -1, 0, "", 1)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_InitializeRelSet)
        End Try

    End Function

    ''' <summary>
    ''' Writes a new status to this monitor's schedule record and sends the changed record out; for
    ''' any other object type it does nothing. The schedule table is refilled under LockTables
    ''' first, so the row is current before it is changed.
    ''' </summary>
    Public Sub ChangeMonitorStatus(ByVal NewStatus As String)

        Dim rl_ChangeMonitorStatus As Integer

        If SyncObjType <> SyncObjectTypes.RealtimeMonitor Then
            Exit Sub
        End If

        Try
            rl_ChangeMonitorStatus = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.ChangeMonitorStatus", -2)

            cSyncCommon.LockTables.WaitOne()
            'OK, read the schedule record.
            Call cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
            Dim DbSchedRecord As SyncDBLib.DBTables.SchedulesRow = Nothing
            DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)

            ' FindByScheduleId returns Nothing for an unknown id. In that case this line throws
            ' and the Catch reports the error.
            DbSchedRecord.Status = NewStatus

            cMELRADEX.cMELRADEXLog.InsertMsg("Schedule/Real-Time Monitor Status=" & DbSchedRecord.Status, True, True)

            Call cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
            Call cProgress.SendRecScheduleChanged(DbSchedRecord)

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_ChangeMonitorStatus)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Logs the start event after connecting to the scheduler servers. RelId ties the event to a
    ''' relation, or is -1 for none. A normal job uses the two resource messages; every other run
    ''' mode builds the text directly and adds the runtime version.
    ''' </summary>
    Private Sub LogJobStart(ByVal RelId As Integer)

        cProgress.ConnectToSchedulerServers(True)

        If SyncRunMode = SyncRunModes.NormalJob Then
            cSyncCommon.LogEvent(EventSeverity.Information,
                        EventCategory.Queue_1,
                        String.Format(MELRADEX_Msg(4696) & MELRADEX_Msg(4697), Name,
                                      Environment.UserDomainName & "\" & Environment.UserName,
                                      MachineName.LocalMachine.ComputerName,
                                      CStr(WinAPIs.GetCurrentProcessId()), MELRADEX_ProductVersion() & "." &
                                     FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart),
                        #1/1/1900#, "", True, MachineName.LocalMachine.ComputerName, False, 0, 0,
                        RelId, False, True, -1, -1, 0, "", 0)
            Exit Sub
        End If

        cSyncCommon.LogEvent(EventSeverity.Information,
                        EventCategory.Queue_1,
                        String.Format("{0} started: {1}, by {2} on {3}. Process ID={4}, OS={5}.{6}, Ver={7}. ", SyncObjTypeName, Name,
                                      Environment.UserDomainName & "\" & Environment.UserName,
                                      MachineName.LocalMachine.ComputerName,
                                      CStr(WinAPIs.GetCurrentProcessId()), Environment.Version.Major, Environment.Version.Minor,
                                      MELRADEX_ProductVersion() & "." &
                                     FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart),
                        #1/1/1900#, "", True, MachineName.LocalMachine.ComputerName, False, 0, 0,
                        RelId, False, True, -1, -1, 0, "", 0)

    End Sub

    ''' <summary>
    ''' Ends a run. LockTables is held for the whole method. The nested calls WriteStatistics,
    ''' DeleteOldPreviewRecords and UpdateStatusAndReschedule wait on it again, which a
    ''' System.Threading.Mutex allows for the thread that owns it, provided each wait is matched by
    ''' a release. ProcessClosingLogEntries and Destructor run in Finally, so closing entries and
    ''' cleanup happen even when an earlier step throws.
    ''' </summary>
    Public Sub Completed()

        Dim rl_Completed As Integer

        Try
            rl_Completed = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.Completed", -2)

            cSyncCommon.LockTables.WaitOne()

            CurJobItem = Nothing

            NodeItem.PurgeObsoleteNodes(True)

            ' A monitor writes its last interval's statistics but passes False, so the counters
            ' remain available for the closing entries.
            If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.RealtimeMonitor AndAlso
                m_RelItems(1) IsNot Nothing Then

                LogBetweenIntervals(False)
            End If

            ' Preview records are removed for normal, history and interrupt runs. A preview run
            ' keeps them.
            If SyncRunMode = SyncRunModes.NormalJob OrElse
               SyncRunMode = SyncRunModes.History OrElse SyncRunMode = SyncRunModes.Interrupt Then
                For RelIdx = 1 To UBound(m_RelItems)
                    If m_RelItems(RelIdx) IsNot Nothing Then _
                        DeleteOldPreviewRecords(m_RelItems(RelIdx).Id)
                Next
            End If

            ' Each relation is disposed and its slot cleared, and the count is reset, before the
            ' end script is considered.
            If m_RelItems IsNot Nothing Then
                For RelIdx = 1 To UBound(m_RelItems)
                    If m_RelItems(RelIdx) IsNot Nothing Then
                        m_RelItems(RelIdx).Dispose()
                        m_RelItems(RelIdx) = Nothing
                    End If
                Next
            End If

            m_NumRelItems = 0

            ' The end script of a schedule or job is decided here. A monitor runs its end script
            ' from Destructor instead, when an interval is active.
            If SyncObjType <> SyncObjectTypes.RealtimeMonitor Then
                'Send job or schedule end script.

                'Run end of job or schedule script.
                If m_MaxErrorForScript < 0 Then
                    ' Example: a setting of -3 runs the end script when the level is 3 or more. A
                    ' setting of 3 runs it when the level is 3 or less, and 0 runs it only when no
                    ' script error was recorded.
                    If cSyncCommon.MaxScriptErrorLevel >= -m_MaxErrorForScript Then
                        RunEndScript()
                    End If
                Else
                    If cSyncCommon.MaxScriptErrorLevel <= m_MaxErrorForScript Then
                        RunEndScript()
                    End If
                End If

                'Reset next job.
                cSyncCommon.MaxScriptErrorLevel = 0
            End If

            ' Stand-alone relations are not rescheduled, so they report this initial value to
            ' JobCompleted.
            Dim NextExecution As Date = #1/1/1900#
            If SyncObjType <> SyncObjectTypes.RelationProcess Then
                UpdateStatusAndReschedule(NextExecution)
            End If

            Call cProgress.JobCompleted(NextExecution, "")

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            ' The inner Try makes sure the routine stack is popped and LockTables is released even
            ' if the closing entries or Destructor throw.
            Try
                'Update the job log and job history.
                ProcessClosingLogEntries()

                Call Destructor()

            Catch ex As Exception
                AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(rl_Completed)
                cSyncCommon.LockTables.ReleaseMutex()
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Number of relation slots. It is 0 after Completed or Destructor.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_NumRelItems
        End Get
    End Property

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Returns the relation in a 1-based slot. When the slot is empty, the set is initialized and
    ''' InitNewRel is True, the relation is loaded from m_RelationIds(Index - 1); a failed load
    ''' returns Nothing. Example: Index 2 loads the id at list position 1. An Index outside the
    ''' array throws IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer, Optional ByVal InitNewRel As Boolean = False) As JobItem
        Get
            If m_RelItems(Index) Is Nothing AndAlso m_Initialized = True Then
                If InitNewRel Then
                    Dim relJob As New JobItem

                    If relJob.InitializeRelation(Me, m_RelationIds(Index - 1), Index, AdjTime) Then
                        LockJobList.WaitOne()

                        m_RelItems(Index) = relJob
                        RelationNames.Add(relJob.Id, relJob.Name)

                        LockJobList.ReleaseMutex()
                    End If
                End If
            End If

            Item = m_RelItems(Index)

        End Get
    End Property

    Private _ClosingOrEndTraceFmtArgs(2) As Object

    ''' <summary>
    ''' Creates the end-of-job alert row with neutral defaults; the alert type, category and
    ''' severity mark it as a completion alert. cSyncDBAccess.Tables must exist before an instance
    ''' is constructed.
    ''' </summary>
    Public Sub New()

        EOJAlertRecord = cSyncDBAccess.Tables.Alerts.NewAlertsRow
        With EOJAlertRecord
            .AlertType = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.SyncCompletion
            .DestRootId = 0
            .DisplayPath = ""
            .EventCategory = DorleTra.MELRADEXCommon.EventCategory.Job_136
            .EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Information
            .EventTime = Date.UtcNow
            .FileName = ""
            .Flags = 0
            .IsResolved = True
            .LastError = 0
            .Message = ""
            .NodeId = 0
            .RelationId = 0
            .ReportTime = #1/1/1900#
            .ResolvedByUser = ""
            .ScheduleId = 0
            .SourceRootId = 0
        End With

    End Sub

    ''' <summary>
    ''' Closes the active relation and returns the next one, loading it on demand through Item. It
    ''' returns Nothing at the end of the set, on a failed load, or on an exception. Example with
    ''' three slots: with slot 1 active, it closes slot 1 and returns slot 2. With slot 3 active, it
    ''' closes slot 3, sets 0 and returns Nothing. A later call while 0 is active returns Nothing
    ''' without closing anything.
    ''' </summary>
    Public Function NextRelationToProcess() As JobItem
        'Stream mode simply loads the next relation to process, if requested.

        Dim rl_NextRelationToProcess As Integer

        Try
            rl_NextRelationToProcess = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.NextRelationToProcess", -2)

            If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                Throw New ApplicationException("Routine invalid for a Real-Time Monitor.")
            End If

            If m_ActiveRelIdx = -1 Then
                'We forgot to initialize the RelationSet first.
                Throw New ApplicationException("Job was not initialized.")
            End If

            ' An index past the last slot is treated as the end of the set.
            If m_ActiveRelIdx > UBound(m_RelItems) Then
                m_ActiveRelIdx = 0
            End If

            If m_ActiveRelIdx > 0 Then
                'If we are returning from a relation, need to close it.
                CloseRelation(m_ActiveRelIdx)

                If m_ActiveRelIdx >= UBound(m_RelItems) Then
                    'End of set.
                    m_ActiveRelIdx = 0
                Else
                    'Set the next relation to process.
                    m_ActiveRelIdx += 1

                    ' With InitNewRel set to True, the relation is loaded if its slot is empty.
                    CurJobItem = Item(m_ActiveRelIdx, True)

                    ' History tables are saved after every move to a new relation.
                    Call SaveHistoryTables(False, True, 0)

                    If CurJobItem IsNot Nothing Then
                        ' The global rule set follows the current relation.
                        cRuleSet = CurJobItem.Rules
                    Else
                        'Relation initialization failed.
                        Return Nothing
                    End If
                End If
            End If

            If m_ActiveRelIdx <= 0 Then
                Return Nothing
            Else
                Return m_RelItems(m_ActiveRelIdx)
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            Return Nothing
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_NextRelationToProcess)
        End Try

    End Function

    ''' <summary>
    ''' Disposes the relation in slot Ordinal and clears the slot under LockJobList. Except in
    ''' Interrupt mode, it also disposes the volume set of every server in ServerSet.
    ''' </summary>
    Public Sub CloseRelation(ByVal Ordinal As Integer)
        'Unload all child objects and release all locally allocated memory.

        Dim rl_CloseRelation As Integer
        Dim MutexIsLocked As Boolean

        Try
            rl_CloseRelation = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.CloseRelation", -2)

            CurJobItem = Nothing

            ' The relation is disposed before the lock is taken; only clearing the slot happens
            ' under LockJobList.
            If m_RelItems(Ordinal) IsNot Nothing Then m_RelItems(Ordinal).Dispose()

            LockJobList.WaitOne()
            ' MutexIsLocked lets Finally release the mutex only when it was actually acquired.
            MutexIsLocked = True

            m_RelItems(Ordinal) = Nothing

            If ServerSet IsNot Nothing AndAlso SyncRunMode <> SyncRunModes.Interrupt Then
                ' Release storage for each server's volume set
                For Each server As QuaroTo.MELRADEXServerItem In ServerSet.Servers
                    If server.Volumes IsNot Nothing Then DirectCast(server.Volumes, VolumeSet).Dispose()
                    ' This clears only the loop variable; ServerSet.Servers still holds the item.
                    server = Nothing
                Next
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_CloseRelation)
            If MutexIsLocked Then LockJobList.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Resets the set for reuse. It disposes and clears every relation slot, runs a monitor's end
    ''' script if an interval is active, and clears the busy status of the schedule record. It also
    ''' closes the schedule lock file, empties the relation id list and disposes any TrialRun.
    ''' m_Initialized ends up False, so a later InitializeRelSet starts over.
    ''' </summary>
    Private Sub Destructor()

        Dim rl_Destructor As Integer
        Dim objIdx As Integer
        Dim MutexIsLocked As Boolean

        Try
            rl_Destructor = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.Destructor", -2)

            CurJobItem = Nothing

            If m_RelItems IsNot Nothing Then
                ' Disposal runs outside LockJobList. The slots are set to Nothing in a second pass
                ' under the lock.
                For objIdx = 1 To UBound(m_RelItems)
                    If m_RelItems(objIdx) IsNot Nothing Then
                        m_RelItems(objIdx).Dispose()
                    End If
                Next
            End If

            LockJobList.WaitOne()
            MutexIsLocked = True

            If m_RelItems IsNot Nothing Then
                For objIdx = 1 To UBound(m_RelItems)
                    If m_RelItems(objIdx) IsNot Nothing Then
                        m_RelItems(objIdx) = Nothing
                    End If
                Next
            End If
            m_NumRelItems = 0

            PriorityDefs = Nothing

            If SyncObjType = SyncObjectTypes.RealtimeMonitor AndAlso cSyncWatch.ActiveInterval <> 0 Then
                RunEndScript()
            End If

            If cSyncCommon.ScheduleId > 0 Then     'Clear busy status if not started via command line.
                ' The table is refilled so that ScheduleResetBusy works on the current row. A
                ' schedule row that no longer exists is skipped.
                Call cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

                Dim DbSchedRecord As SyncDBLib.DBTables.SchedulesRow
                Dim SBusy As SyncCommonLib.MELRADEXSyncBusy

                DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)

                SBusy = New SyncCommonLib.MELRADEXSyncBusy(cSyncCommon)
                If Not DbSchedRecord Is Nothing Then
                    ' The changed record is sent out only when ScheduleResetBusy returns True.
                    If SBusy.ScheduleResetBusy(DbSchedRecord, True, False) Then
                        Call cProgress.SendRecScheduleChanged(DbSchedRecord)
                    End If
                End If
            End If

            ' The per-schedule lock file stream is closed. The name shown in the log is rebuilt
            ' from LockPathBasePath, then _S, then the schedule id, with a .tmp extension.
            If SchedLockStream IsNot Nothing Then
                SchedLockStream.Close()
                SchedLockStream.Dispose()
                SchedLockStream = Nothing

                cMELRADEX.cMELRADEXLog.InsertMsg("Lock file released=" & cSyncCommon.LockPathBasePath(False) & "_S" &
                                cSyncCommon.ScheduleId & ".tmp", True, True)
            End If

            m_RelationIds.Clear()

            If cTrialRun IsNot Nothing Then
                cTrialRun.Dispose()
                cTrialRun = Nothing
            End If

            m_Initialized = False
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_Destructor)
            If MutexIsLocked Then LockJobList.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the largest number of root paths in any relation of the run, and at least 1. With a
    ''' schedule, it counts RootPaths rows per relation of that schedule in the database; without
    ''' one, it uses the Roots of the loaded relations. The first result is cached in a per-instance
    ''' Static local and returned on every later call. Example: relations with 2, 5 and 3 roots give
    ''' 5.
    ''' </summary>
    Public Function MaxPaths() As Integer

        Dim rl_MaxPaths As Integer
        Dim MaxCount As Integer
        Static CachedMaxCount As Integer = 0
        Dim relIdx As Integer

        Try
            rl_MaxPaths = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.MaxPaths", -2)
            cSyncCommon.LockTables.WaitOne()

            ' A Return inside the Try still runs Finally, so the routine pop and the mutex release
            ' also happen on the cached path.
            If CachedMaxCount > 0 Then
                Return CachedMaxCount
            End If

            If cSyncCommon.ScheduleId > 0 Then
                ' If job file, read from database.
                Dim rdr As DataTable = Nothing
                cAdoNet.FillDataTable(
                            "Select RootPaths.RelationId, Count(*) as RootCount From " &
                            "RootPaths Inner Join JobDefinitions on JobDefinitions.RelationId = " &
                            "RootPaths.RelationId Where JobDefinitions.ScheduleId = " & cSyncCommon.ScheduleId &
                            " Group By RootPaths.RelationId", rdr, CommandType.Text, 600, Nothing, Nothing, False,
                            Nothing, 0, Nothing, Nothing, False)

                ' RootCount is read from each grouped row. An empty result leaves MaxCount at 0,
                ' which is raised to 1 below.
                For Each rplRecord As DataRow In rdr.Rows
                    If CInt(rplRecord("RootCount")) > MaxCount Then
                        MaxCount = CInt(rplRecord("RootCount"))
                    End If
                Next

                rdr.Dispose()
                rdr = Nothing
            Else
                ' If not, use structure set
                For relIdx = 1 To m_NumRelItems
                    If Not m_RelItems(relIdx).Roots Is Nothing Then
                        If m_RelItems(relIdx).Roots.Count > MaxCount Then
                            MaxCount = m_RelItems(relIdx).Roots.Count
                        End If
                    End If
                Next
            End If

            'One for job, one for each relation plus one for each path (at least).
            If MaxCount = 0 Then MaxCount = 1

            CachedMaxCount = MaxCount

            Return MaxCount
        Catch ex As Exception
            ' Rethrows the exception after Finally has popped the routine and released LockTables.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_MaxPaths)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Largest rule count over slots 1 to m_NumRelItems, or 0 when the set is empty. Unlike
    ''' MaxPaths, the result is not cached and no lock is taken.
    ''' </summary>
    Public Function MaxRules() As Integer

        Dim MaxCount As Integer
        Dim relIdx As Integer

        For relIdx = 1 To m_NumRelItems
            If m_RelItems(relIdx).Rules.Count > MaxCount Then
                MaxCount = m_RelItems(relIdx).Rules.Count
            End If
        Next

        Return MaxCount
    End Function

    ''' <summary>
    ''' Runs the start script only if LoadScripts created one.
    ''' </summary>
    Friend Sub RunStartScript()

        If Not m_ScriptStart Is Nothing Then
            RunScript(m_ScriptStart)
        End If
    End Sub

    ''' <summary>
    ''' Runs the end script only if LoadScripts created one.
    ''' </summary>
    Friend Sub RunEndScript()

        If Not m_ScriptEnd Is Nothing Then
            RunScript(m_ScriptEnd)
        End If
    End Sub

    ''' <summary>
    ''' Runs a start or end script, either on each agent that holds a flagged rule path of this
    ''' schedule or locally through Shell. Failures are logged and reported, not rethrown to the
    ''' caller. Nothing runs for normal, preview and history runs, or for stand-alone relations.
    ''' </summary>
    Private Sub RunScript(ByVal Script As ScriptData)

        Dim rl_RunScript As Integer
        Dim ProgPath As String
        Dim CmdLine As String
        Dim FTReq As ZendaTec.FileTaskRequest
        Dim SIOItem As MELRADEXComServiceSetLib.ComServiceItem
        Dim rdr As DataTable = Nothing
        Dim rec As DataRow
        Dim agents As List(Of MELRADEXComServiceSetLib.ComServiceItem)
        Dim server As QuaroTo.MELRADEXServerItem

        Try
            rl_RunScript = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.RunScript", -2)

            agents = ServiceSet.CloneAgentList

            ' A blank or all-space path only logs that no script is defined.
            If Len(Trim(Script.Path)) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("No script defined: " & Script.Name, True, True)
                Exit Sub
            End If

            If SyncRunMode = SyncRunModes.NormalJob OrElse
              SyncRunMode = SyncRunModes.PreviewRun OrElse
              SyncRunMode = SyncRunModes.History OrElse
              SyncObjType = SyncObjectTypes.RelationProcess Then
                'Do not run scripts when interrogating jobs or schedules or relations.
                Exit Sub
            End If

            ' Remote scripts: the query selects the distinct server names of root paths that
            ' belong to this schedule's relations and have a RelationRulePaths entry with Flags =
            ' 1.
            If Script.IsRemote Then
                cProgress.StartInitTask(String.Format(MELRADEX_Msg(6678), Script.Name), False, True)

                rdr = Nothing

                ' The Jet form wraps the joins in parentheses, as Jet SQL requires when more than
                ' two tables are joined. Apart from that, it is the same query as the SQL Server
                ' form.
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable(
                        String.Format("select distinct s.ServerName from ((JobDefinitions as jd inner join RootPaths as " &
                            "rp on rp.RelationId = jd.RelationId) inner join Servers as s on s.ServerId = rp.AgentId) " &
                            "inner join (Select rrp.RelationId, rrp.RootNumber from RelationRules as r inner join " &
                            "RelationRulePaths rrp on rrp.RelationId = r.RelationId where rrp.Flags = 1) as rs on " &
                            "rs.RelationId = rp.RelationId and rs.RootNumber = rp.RootNumber where jd.ScheduleId={0} ",
                            cSyncCommon.ScheduleId), rdr, CommandType.Text, 600, Nothing, Nothing, False,
                        Nothing, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable(
                        String.Format("select distinct s.ServerName from JobDefinitions as jd inner join RootPaths as " &
                            "rp on rp.RelationId = jd.RelationId inner join Servers as s on s.ServerId = rp.AgentId " &
                            "inner join (Select rrp.RelationId, rrp.RootNumber from RelationRules as r inner join " &
                            "RelationRulePaths rrp on rrp.RelationId = r.RelationId where rrp.Flags = 1) as rs on " &
                            "rs.RelationId = rp.RelationId and rs.RootNumber = rp.RootNumber where jd.ScheduleId={0} ",
                            cSyncCommon.ScheduleId), rdr, CommandType.Text, 600, Nothing, Nothing, False,
                        Nothing, 0, Nothing, Nothing, False)
                End If

                ' Each server name is matched to an agent by comparing upper-case names. Names
                ' with no matching agent are only logged, and only when logging is active.
                For Each rec In rdr.Rows
                    SIOItem = Nothing

                    For Each agent In agents
                        If agent.ComServerNameUpper = CStr(rec("ServerName")).ToUpperInvariant Then
                            SIOItem = agent
                            Exit For
                        End If
                    Next

                    If SIOItem Is Nothing Then
                        'Should never happen.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find ServerName={0}", CStr(rec("ServerName"))), True, True)
                        End If
                    Else
                        Try
                            FTReq = New ZendaTec.FileTaskRequest()
                            With FTReq
                                server = ServerSet.FindServer(SIOItem.ComServerNameUpper)

                                ' The action starts as a plain remote script and becomes the
                                ' start-script action when IsStartScript is set.
                                .FileAction = ZendaTec.FileTaskRequest.ActionRequests.RunScriptRemote
                                If Script.IsStartScript Then
                                    .FileAction = ZendaTec.FileTaskRequest.ActionRequests.RunStartScriptRemote
                                End If

                                .PrimaryFileName = Script.Path
                                ' The wait time in seconds is carried in the BytesCopied field of
                                ' the request.
                                .BytesCopied = Script.Wait
                                .ComServiceAccessName = SIOItem.AccessName
                                .ComServerName = SIOItem.ComServerName
                                .JobDisplayId = ServiceSet.JobDisplayId
                                .AgentReg1 = server.AgentReg1S
                                .AgentReg2 = server.AgentReg2S
                            End With

                            ' Sent with Integer.MaxValue as the last argument. An error from the
                            ' agent comes back in FTReq.ex and is reported without stopping the
                            ' loop over the other servers.
                            FTReq = SIOItem.FileIOFileTaskRequest(FTReq, True, Integer.MaxValue)

                            If FTReq.ex IsNot Nothing Then
                                cSyncCommon.DebugNotify(
                                      FTReq.ex,
                                      String.Format(MELRADEX_Msg(6679),
                                          Script.Name, SIOItem.DisplayName(False)), MsgBoxStyle.Critical)
                            End If

                        Catch ex As Exception
                            ' An exception for one server is reported, and the next server is
                            ' still tried.
                            cSyncCommon.DebugNotify(ex,
                                      String.Format(MELRADEX_Msg(6680),
                                          Script.Name, SIOItem.DisplayName(False)), MsgBoxStyle.Critical)
                        End Try
                    End If
                Next

                ' A remote script is never also run locally.
                Exit Sub
            End If

            ProgPath = Script.Path

            ' From this point, CmdLine is treated as the program to start and ProgPath as the text
            ' passed after it; both come from the script text.
            CmdLine = cMELRADEX.MELRADEX_ParseDelimitedString(ProgPath, " ")

            ' Environment variables such as %TEMP% are expanded in both parts before use.
            CmdLine = Environment.ExpandEnvironmentVariables(CmdLine)
            ProgPath = Environment.ExpandEnvironmentVariables(ProgPath)

            ' A drive-qualified program such as D:\Tools\run.bat switches the current drive to D
            ' and the current directory to the program's folder, so relative paths used by the
            ' script resolve there.
            If Mid$(CmdLine, 2, 1) = ":" Then
                ChDrive(Left(CmdLine, 1))
                ChDir(cMELRADEX.MELRADEX_GetDirFromPath(CmdLine, False))
            End If

            ' Example: D:\s\a.vbs becomes WScript.exe "D:\s\a.vbs". Any other program, or a .vbs
            ' line that already names WScript.exe, is only wrapped in quotes.
            If Right$(CmdLine, 4).ToUpperInvariant = ".VBS" AndAlso
              Not CmdLine.ToUpperInvariant().Contains("WSCRIPT.EXE") Then
                CmdLine = "WScript.exe """ & CmdLine & """"
            Else
                CmdLine = """" & CmdLine & """"
            End If

            cProgress.StartInitTask(String.Format(MELRADEX_Msg(4458), Script.Name, CmdLine), True, True)

            Dim WaitForReturn As Boolean = True
            Dim TimeOut As Integer = -1

            ' Shell always waits for the process to end. The timeout is -1 (no limit), except for
            ' a start script with a positive Wait, where Wait = 30 gives 30000 ms. End scripts
            ' always wait without limit, because LoadScripts never sets Wait or IsStartScript for
            ' them.
            If Script.IsStartScript AndAlso Script.Wait > 0 Then TimeOut = Script.Wait * 1000

            Try
                cMELRADEX.cMELRADEXLog.InsertMsg("Executing script: " & Trim$(CmdLine & " " & ProgPath), True, True)

                ' A failure to start the program is logged as a script error event naming the
                ' script; the method then ends normally.
                Shell(CmdLine & " " & ProgPath, AppWinStyle.NormalNoFocus, WaitForReturn, TimeOut)

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")

                cSyncCommon.LogEvent(EventSeverity.Error,
                                     EventCategory.Script_23,
                                     MELRADEX_Msg(587, Script.Name),
                                     #1/1/1900#, Script.Path, False, "", False, 0, 0, -1, False, True, -1, -1, 0,
                                     Script.Path, 1)
            End Try

        Catch ex As Exception
            AssertDebugNotify(ex, MELRADEX_Msg(3506), "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_RunScript)
        End Try

    End Sub

    ''' <summary>
    ''' Builds m_ScriptStart and m_ScriptEnd from the schedule's ScriptOnStart and ScriptOnFinish
    ''' text, but only in the run modes where RunScript would run them. The start script takes its
    ''' remote flag from RunScriptRemote and its wait from ScriptWait. The end script uses
    ''' RunScriptRemote2 and has no wait. Blank text leaves the field as it was.
    ''' </summary>
    Private Sub LoadScripts()

        Dim rl_LoadScripts As Integer

        rl_LoadScripts = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.LoadScripts", -2)

        If SyncRunMode <> SyncRunModes.NormalJob AndAlso
           SyncRunMode <> SyncRunModes.PreviewRun AndAlso
           SyncRunMode <> SyncRunModes.History AndAlso
           SyncObjType <> SyncObjectTypes.RelationProcess Then
            Dim DbSchedRecord As SyncDBLib.DBTables.SchedulesRow

            DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
            If DbSchedRecord Is Nothing Then
                cMELRADEX.MELRADEX_ErrAttach(1009, MELRADEX_Msg(574, cSyncCommon.ScheduleId.ToString), True, False, -1, False, 0, 0, Nothing, "")
                cMELRADEX.MELRADEX_ErrRaise()
            End If

            'Retrieve the schedule's onstart script.
            Dim ScriptText As String = Trim(DbSchedRecord.ScriptOnStart)
            If Len(ScriptText) > 0 Then
                m_ScriptStart = New ScriptData

                m_ScriptStart.Path = ScriptText
                m_ScriptStart.IsStartScript = True

                If (DbSchedRecord.Flags And SchedulesFlags.RunScriptRemote) <> 0 Then
                    m_ScriptStart.IsRemote = True
                End If

                If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                    m_ScriptStart.Name = MELRADEX_Msg(588)
                Else    'job file/schedule
                    m_ScriptStart.Name = String.Format("Start of {0}", SyncObjTypeName)
                End If

                m_ScriptStart.Wait = DbSchedRecord.ScriptWait
            End If

            'Retrieve the schedule or monitor onfinish script.
            Dim EndScriptText As String = Trim(DbSchedRecord.ScriptOnFinish)
            If Len(EndScriptText) > 0 Then
                m_ScriptEnd = New ScriptData

                m_ScriptEnd.Path = EndScriptText

                If (DbSchedRecord.Flags And SchedulesFlags.RunScriptRemote2) <> 0 Then
                    m_ScriptEnd.IsRemote = True
                End If

                If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                    m_ScriptEnd.Name = MELRADEX_Msg(590)
                Else
                    m_ScriptEnd.Name = String.Format("End of {0}", SyncObjTypeName)
                End If
            End If
        End If

        cMELRADEX.MELRADEX_RoutinePop(rl_LoadScripts)

    End Sub

    ''' <summary>
    ''' Writes the end-of-run events and builds the end-of-job alert. Preview runs log folder, file
    ''' and warning counts. Other runs that are not normal also write a job-level statistics row and
    ''' copy every line into EOJAlertRecord.Message. Normal runs log only when warnings occurred,
    ''' and otherwise delete this execution's job log rows. The alert is written at the end whenever
    ''' its message is non-empty.
    ''' </summary>
    Private Sub ProcessClosingLogEntries()

        Dim rl_ProcessClosingLogEntries As Integer
        Dim CloseTraceFmtArg As String

        Try
            rl_ProcessClosingLogEntries = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.ProcessClosingLogEntries", -2)

            Dim ClosingMessageSeverity As DorleTra.MELRADEXCommon.EventSeverity =
                DorleTra.MELRADEXCommon.EventSeverity.Information

            ' The cancel event becomes a Warning when a relation was aborted, except for monitors.
            If SyncObjType <> SyncObjectTypes.RealtimeMonitor AndAlso
              JobSet.RelationAborted Then
                ClosingMessageSeverity = DorleTra.MELRADEXCommon.EventSeverity.Warning
            End If

            Dim jobStats As ZendaTec.JobStatistics = cProgress.CurrentJobStatistics
            Dim DurationInSeconds As Double
            DurationInSeconds = cProgress.JobDuration.TotalSeconds
            ' Preview: only counts and the end or cancel message are logged. No statistics row or
            ' alert text is produced here.
            If SyncRunMode = SyncRunModes.PreviewRun Then
                CloseTraceFmtArg = String.Format(MELRADEX_Msg(4459) &
                                                 MELRADEX_Msg(4453), jobStats.FoldersAdded.ToString("#,##0"),
                                                jobStats.FoldersAltered.ToString("#,##0"), jobStats.FoldersDeleted.ToString("#,##0"),
                                                jobStats.FoldersScanned.ToString("#,##0"))
                cSyncCommon.LogEvent(EventSeverity.Information,
                                    EventCategory.System_67, CloseTraceFmtArg,
                                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                CloseTraceFmtArg = String.Format(MELRADEX_Msg(4460),
                                                 cMELRADEX.MELRADEX_FormatByteCount(jobStats.BytesCopied, False, False, False),
                                                 cMELRADEX.MELRADEX_FormatByteCount(BytesDeleted, False, False, False), jobStats.FilesAdded.ToString("#,##0"),
                                                 jobStats.FilesReplaced.ToString("#,##0"), jobStats.FilesAltered.ToString("#,##0"),
                                                 jobStats.FilesDeleted.ToString("#,##0"), jobStats.FilesScanned.ToString("#,##0"))

                cSyncCommon.LogEvent(EventSeverity.Information,
                                    EventCategory.System_67, CloseTraceFmtArg,
                                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                CloseTraceFmtArg = String.Format(MELRADEX_Msg(4755),
                                    SyncObjTypeName, jobStats.NumWarnings, jobStats.NumExceptions)

                cSyncCommon.LogEvent(EventSeverity.Information,
                                    EventCategory.System_67, CloseTraceFmtArg,
                                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                If cSyncCommon.SyncStatus = SyncStsTypes.REQUIREMENT_FAILED Then
                    If cProgress IsNot Nothing Then cProgress.StartInitTask(String.Format(MELRADEX_Msg(4765), SyncObjTypeName), True, True)

                    ' A cancel with an aborted relation logs a relation cancel. Otherwise the run
                    ' was canceled as a whole, and the message names who canceled it and from
                    ' where.
                    If JobSet.RelationAborted Then
                        'Job cancelation.
                        CloseTraceFmtArg = String.Format(MELRADEX_Msg(5667) &
                                        MELRADEX_Msg(4759), SyncObjTypeName, JobSet.Name,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.Job_12,
                                        CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                    Else
                        ' The abort flags are reset here, after UpdateStatusAndReschedule in
                        ' Completed has already read them, so the next run starts with them
                        ' cleared.
                        AnyRelationAborted = False
                        JobPathsInvalidated = 0

                        ' Empty canceler fields default to System and to the local computer name.
                        If Len(CanceledBy) = 0 Then
                            CanceledBy = "System"
                        End If

                        If Len(CanceledFrom) = 0 Then
                            CanceledFrom = MachineName.LocalMachine.ComputerName
                        End If
                        CloseTraceFmtArg = String.Format(MELRADEX_Msg(4756) & MELRADEX_Msg(4757),
                                        SyncObjTypeName, JobSet.Name, CanceledBy, CanceledFrom,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(ClosingMessageSeverity,
                                        EventCategory.Cancel_47,
                                        CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                    End If

                Else
                    If cProgress IsNot Nothing Then cProgress.StartInitTask(String.Format(MELRADEX_Msg(4766), SyncObjTypeName), True, True)

                    CloseTraceFmtArg = String.Format(MELRADEX_Msg(4758) &
                                        MELRADEX_Msg(4759), SyncObjTypeName, JobSet.Name,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                    cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.System_64, CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                End If
            ElseIf SyncRunMode <> SyncRunModes.NormalJob Then
                ' Write statistics only for one job
                JobSet.WriteStatistics(BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Nothing, False)

                'Var for collecting the message to the alertrecord in the Alerts table.
                If Len(EOJAlertRecord.Message) > 0 Then EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & vbCrLf

                ' The header line names the object type: Monitor, Schedule for a backup, or Job
                ' otherwise. An existing message is first followed by a blank line, so several
                ' closing blocks stay separated.
                If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                    EOJAlertRecord.Message = EOJAlertRecord.Message & String.Format("Statistics for Monitor: {0}", Name)
                ElseIf SyncObjType = SyncObjectTypes.Backup Then
                    EOJAlertRecord.Message = EOJAlertRecord.Message & String.Format("Statistics for Schedule: {0}", Name)
                Else
                    EOJAlertRecord.Message = EOJAlertRecord.Message & String.Format("Statistics for Job: {0}", Name)
                End If

                CloseTraceFmtArg = String.Format(MELRADEX_Msg(4760),
                                    SyncObjTypeName, jobStats.FoldersAdded, jobStats.FoldersAltered,
                                    jobStats.FoldersDeleted, jobStats.FoldersScanned)

                EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                cSyncCommon.LogEvent(EventSeverity.Information,
                                    EventCategory.System_67, CloseTraceFmtArg,
                                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                CloseTraceFmtArg = String.Format(MELRADEX_Msg(4761),
                                   SyncObjTypeName, cMELRADEX.MELRADEX_FormatByteCount(jobStats.BytesCopied, False, False, False),
                                   cMELRADEX.MELRADEX_FormatByteCount(BytesDeleted, False, False, False), jobStats.FilesAdded, jobStats.FilesReplaced,
                                    jobStats.FilesAltered, jobStats.FilesDeleted, jobStats.FilesScanned)

                EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                cSyncCommon.LogEvent(EventSeverity.Information,
                                    EventCategory.System_67, CloseTraceFmtArg,
                                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                    ' Monitors also report the total of full scans and subfolder scans.
                    CloseTraceFmtArg = String.Format(MELRADEX_Msg(5668), SyncObjTypeName, NumFullScans + NumSubfolderScans)

                    EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                    cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.System_67, CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)
                End If

                CloseTraceFmtArg = String.Format(MELRADEX_Msg(6681),
                                    SyncObjTypeName, jobStats.NumWarnings, jobStats.NumExceptions,
                                    cMELRADEX.MELRADEX_FormatByteCount(BytesTransmitted, False, False, False))

                EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                cSyncCommon.LogEvent(EventSeverity.Information,
                    EventCategory.System_67, CloseTraceFmtArg,
                    #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                If cSyncCommon.SyncStatus = SyncStsTypes.REQUIREMENT_FAILED Then

                    If JobSet.RelationAborted Then
                        'Relation cancelation.
                        CloseTraceFmtArg = String.Format(MELRADEX_Msg(5667) &
                                        MELRADEX_Msg(4759), SyncObjTypeName, JobSet.Name,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                        EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.Job_12,
                                        CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                    Else
                        AnyRelationAborted = False
                        JobPathsInvalidated = 0

                        If Len(CanceledBy) = 0 Then CanceledBy = "System"
                        If Len(CanceledFrom) = 0 Then CanceledFrom = MachineName.LocalMachine.ComputerName

                        CloseTraceFmtArg = String.Format(MELRADEX_Msg(4756) & MELRADEX_Msg(4757),
                                        SyncObjTypeName, JobSet.Name, CanceledBy, CanceledFrom,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                        EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(ClosingMessageSeverity,
                                        EventCategory.Cancel_47,
                                        CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                    End If

                Else
                    CloseTraceFmtArg = String.Format(MELRADEX_Msg(4758) &
                                        MELRADEX_Msg(4759), SyncObjTypeName, JobSet.Name,
                                        cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False))

                    EOJAlertRecord.Message = EOJAlertRecord.Message & vbCrLf & CloseTraceFmtArg

                    cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.System_64, CloseTraceFmtArg,
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                End If
            Else
                ' Normal runs write events only when warnings occurred. With no warnings, the job
                ' log rows of this ExecId are deleted and no closing event is written.
                If jobStats.NumWarnings > 0 Then
                    cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.System_67,
                                        String.Format(MELRADEX_Msg(4755),
                                             SyncObjTypeName, jobStats.NumWarnings, jobStats.NumExceptions),
                                        #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                    If cSyncCommon.SyncStatus = SyncStsTypes.REQUIREMENT_FAILED Then
                        If Len(CanceledBy) = 0 Then CanceledBy = "System"
                        If Len(CanceledFrom) = 0 Then CanceledFrom = MachineName.LocalMachine.ComputerName

                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.Cancel_47,
                                        MELRADEX_Msg(599, JobSet.Name, CanceledBy, CanceledFrom,
                                                cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False)),
                                        #1/1/1900#, "", False, "", False, jobStats.BytesCopied, DurationInSeconds,
                                        -1, False, True, -1, -1, 0, "", 0)
                    Else
                        cSyncCommon.LogEvent(EventSeverity.Information,
                                        EventCategory.System_64,
                                        MELRADEX_Msg(600, JobSet.Name,
                                                cMELRADEX.MELRADEX_FormatDuration(DurationInSeconds, False, True, False)),
                                        #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)
                    End If
                Else
                    cAdoNet.ExecuteCmd("DelJobLogByExecId", CommandType.StoredProcedure, 600,
                                       New Object() {cSyncCommon.ExecId}, New String() {"@paramExecId"}, Nothing, False)
                End If
            End If

            jobStats = Nothing

            'Write the general alert record.
            If Len(EOJAlertRecord.Message) > 0 Then
                'Write alert record.
                EOJAlertRecord.EventTime = Date.UtcNow
                ' EventTime is refreshed to UTC just before the write, replacing the time set at
                ' construction.
                Call cSyncCommon.cAlertMessage.WriteAlert(EOJAlertRecord, Nothing)
            End If

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_ProcessClosingLogEntries)
        End Try

    End Sub


    ''' <summary>
    ''' Adds one JobStatistics row from the current progress counters and, for a relation, updates
    ''' its RelationRoots summary. Job-level counts are used when RelItem is Nothing and ForInterval
    ''' is False; otherwise the relation counts and the step start time are used. The byte
    ''' parameters shadow the fields of the same names. Nothing is written when ExecId is 0, or when
    ''' cAdoNet or cProgress is Nothing.
    ''' </summary>
    Public Sub WriteStatistics(ByVal NumBytesDeleted As Long, ByVal BytesTransmitted As Long,
                               ByVal SourceBytes As Long, ByVal DeltaBytes As Long, ByVal LocalDeltaBytes As Long,
                               ByVal DeltaModeBytes As Long, ByVal RelItem As JobItem, Optional ByVal ForInterval As Boolean = False)


        Dim rl_WriteStatistics As Integer

        Try
            rl_WriteStatistics = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.WriteStatistics", -2)

            cSyncCommon.LockTables.WaitOne()

            ' Exit Sub inside the Try still runs Finally, which releases LockTables.
            If cSyncCommon.ExecId = 0 Then
                'If we are offline or the database drive is full.
                Exit Sub
            End If

            If cAdoNet Is Nothing Then Exit Sub
            If cProgress Is Nothing Then Exit Sub
            Dim LtJobStats As ZendaTec.JobStatistics
            Dim LtJobStartTime As Date

            If RelItem Is Nothing AndAlso ForInterval = False Then
                LtJobStats = cProgress.CurrentJobStatistics
                LtJobStartTime = cProgress.JobStartTime
            Else
                LtJobStats = cProgress.CurrentRelationStatistics
                LtJobStartTime = cProgress.StepStartTime
            End If

            If RelItem IsNot Nothing Then
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)

                Dim rplRow As SyncDBLib.DBTables.RelationRootsRow
                rplRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(RelItem.Id)

                If rplRow IsNot Nothing Then
                    With rplRow

                        .LastNumScanned = LtJobStats.FilesScanned + LtJobStats.FoldersScanned

                        ' The last-run figures are updated only when SyncStatus, read as an
                        ' integer, is below 3, or always for a monitor. The scanned count above is
                        ' updated in every case.
                        If CInt(cSyncCommon.SyncStatus) < 3 OrElse SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                            .LastNumFiles = LtJobStats.FilesAdded + LtJobStats.FilesAltered + LtJobStats.FilesDeleted + LtJobStats.FilesReplaced +
                                            LtJobStats.FoldersAdded + LtJobStats.FoldersAltered + LtJobStats.FoldersDeleted
                            .LastDuration = cProgress.StepDuration.TotalSeconds

                            .LastCompleted = Date.UtcNow

                            If SyncObjType = SyncObjectTypes.RealtimeMonitor Then
                                .LastBytesPerSecond = 0
                            Else
                                ' Adding 1 to the duration avoids division by zero. Example:
                                ' 1,000,000 bytes over 9 seconds gives 100,000 per second.
                                .LastBytesPerSecond = LtJobStats.BytesCopied / (.LastDuration + 1)
                            End If

                            .LastBlocksize = 65536

                            If cSyncCommon.ScheduleId > 0 Then .LastScheduleId = cSyncCommon.ScheduleId
                        End If

                    End With

                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
                End If
            End If

            Dim Efficiency As Single
            If DeltaModeBytes > 0 Then
                ' Efficiency stays 0 when DeltaModeBytes is 0. Example: LocalDeltaBytes 1000,
                ' DeltaBytes 200 and DeltaModeBytes 400 give (1000 - 200) / 400 = 2.
                Efficiency = (LocalDeltaBytes - DeltaBytes) / DeltaModeBytes
            End If

            Dim JbStatsRow As SyncDBLib.DBTables.JobStatisticsRow
            JbStatsRow = cSyncDBAccess.Tables.JobStatistics.NewJobStatisticsRow

            With JbStatsRow
                .BytesCopied = LtJobStats.BytesCopied
                .BytesDeleted = NumBytesDeleted
                .BytesTransmitted = BytesTransmitted

                .CompletionTime = Date.UtcNow
                .DeltaEfficiency = Efficiency
                .Duration = cProgress.JobDuration.TotalSeconds

                ' Each row takes the next per-instance event number: 1, 2, 3 and so on.
                .EventNum = NextJobStatisticsEventId
                .ExecId = cSyncCommon.ExecId
                .FilesAdded = LtJobStats.FilesAdded
                .FilesAltered = LtJobStats.FilesAltered
                .FilesRemoved = LtJobStats.FilesDeleted
                .FilesReplaced = LtJobStats.FilesReplaced
                .FilesScanned = LtJobStats.FilesScanned
                .Flags = 0
                .FoldersAdded = LtJobStats.FoldersAdded
                .FoldersAltered = LtJobStats.FoldersAltered
                .FoldersRemoved = LtJobStats.FoldersDeleted
                .FoldersScanned = LtJobStats.FoldersScanned

                .LocalDeltaBytes = LocalDeltaBytes
                .NumErrors = LtJobStats.NumWarnings
                .NumExceptions = LtJobStats.NumExceptions

                ' A relation id of 0 marks a job-level or interval row.
                If RelItem Is Nothing Then
                    .RelationId = 0
                Else
                    .RelationId = RelItem.Id
                End If

                .ScheduleId = cSyncCommon.ScheduleId

                .Server = MachineName.LocalMachine.ComputerName
                .SourceBytes = SourceBytes
                .SourceBytesForDelta = DeltaModeBytes
                .StartTime = LtJobStartTime
                .UserId = UserId

                .RootNum = 0
                .Subfolder = ""
                .FileName = ""
                .IsSource = False
                .UsedDeltas = False
                .FileAction = 0
            End With

            Call cSyncDBAccess.Tables.JobStatistics.AddJobStatisticsRow(JbStatsRow)

            Call cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobStatistics)
            ' The in-memory table is cleared after the update, so rows do not pile up between
            ' calls.
            cSyncDBAccess.Tables.JobStatistics.Clear()

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_WriteStatistics)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Decides the schedule's next state after a run. In order, it reloads the schedule, loads the
    ''' Cloud group and initial-sync rows, and recomputes the daily termination time. A failed run
    ''' with retries left is set up for a retry; otherwise it sets the status, applies the monitor
    ''' or hold overrides, records last-run figures, reschedules repeating schedules, clears
    ''' FailCount and the init flags, and saves. NextExecution is assigned only inside the retry
    ''' branch.
    ''' </summary>
    Private Sub UpdateStatusAndReschedule(ByRef NextExecution As Date)

        Dim rl_UpdateStatusAndReschedule As Integer
        Dim SevInf As DorleTra.MELRADEXCommon.EventSeverity
        Dim FmtId As DorleTra.MELRADEXCommon.EventCategory
        Dim StatusBeforeCancel As Short
        Dim ErrMsg As String = ""
        Dim toDelete As SyncDBLib.DBTables.SchedulesRow = Nothing
        Dim SchGroup As SyncDBLib.DBTables.SchedulesRow = Nothing
        Dim DbSchedRecord As SyncDBLib.DBTables.SchedulesRow = Nothing

        Try
            rl_UpdateStatusAndReschedule = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.UpdateStatusAndReschedule", -2)
            cSyncCommon.LockTables.WaitOne()

            NextExecution = #1/1/1900#

            ' Constraints are suspended while DesktopFolders and Schedules are refilled, then
            ' restored to their earlier setting.
            Dim keepFKNetworkDest As Boolean = cSyncDBAccess.Tables.EnforceConstraints
            ' These will be updated in the Cloud data set.
            cSyncDBAccess.Tables.EnforceConstraints = False

            Call cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)
            Call cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

            cSyncDBAccess.Tables.EnforceConstraints = keepFKNetworkDest

            DbSchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)
            If DbSchedRecord Is Nothing Then
                Throw New Exception(String.Format(MELRADEX_Msg(574), cSyncCommon.ScheduleId))
            End If

            ' Cloud: the rows whose NextSecurityId equals this schedule id must include an
            ' IsCloudGroup row and an IsInitialSync row. If either is missing, an exception ends
            ' the method through the Catch. When several rows match, the last one of each kind
            ' wins.
            If cMELRADEX.ProductCategory = ProductCategories.Cloud Then
                If cAdoNet.IsJet Then
                    ' Jet takes a positional ? parameter, while SQL Server uses the named
                    ' @ScheduleId; both bind the schedule id.
                    Call cAdoNet.FillDataTable("Select * From Schedules Where NextSecurityId=?", Nothing, CommandType.Text, 600,
                                               New Object() {DbSchedRecord.ScheduleId}, New String() {"@ScheduleId"}, True,
                                               cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)
                Else
                    Call cAdoNet.FillDataTable("Select * From Schedules Where NextSecurityId=@ScheduleId", Nothing, CommandType.Text, 600,
                                               New Object() {DbSchedRecord.ScheduleId}, New String() {"@ScheduleId"}, True,
                                               cSyncDBAccess.Tables.Schedules, 0, Nothing, Nothing, False)
                End If

                For Each cloudSched In From cloudSchedRec In cSyncDBAccess.Tables.Schedules
                                       Where cloudSchedRec.NextSecurityId = DbSchedRecord.ScheduleId
                    If (cloudSched.Flags And SchedulesFlags.IsCloudGroup) <> 0 Then
                        SchGroup = cloudSched
                    ElseIf (cloudSched.Flags And SchedulesFlags.IsInitialSync) <> 0 Then
                        toDelete = cloudSched
                    End If
                Next

                If SchGroup Is Nothing OrElse toDelete Is Nothing Then
                    Throw New Exception(String.Format(MELRADEX_Msg(6136),
                                                      cSyncCommon.ScheduleId))
                End If
            End If

            With DbSchedRecord
                ' Reset to a far-future value, so that any termination time found below is earlier
                ' and replaces it.
                DailyTermTime = #8/15/2089#
                CancelCopiesAtIntervalEnd = (.Flags And SchedulesFlags.CancelCopiesAtEndOfInterval) <> 0

                If (.Flags And SchedulesFlags.UseDailyTermTime) <> 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Using daily termination time.", True, True)

                    ' Example: a termination of 18:00 evaluated at 19:00 gives 18:00 today, which
                    ' is already past, so it moves to 18:00 tomorrow.
                    DailyTermTime = Today.AddSeconds(.Terminate.TimeOfDay.TotalSeconds)

                    If DailyTermTime <= Now Then
                        DailyTermTime = DailyTermTime.AddDays(1)
                    End If
                End If

                ' A repeating schedule may end sooner. RepeatUntil is added as seconds after
                ' midnight, and the resulting time becomes the termination time when it is
                ' earlier.
                If .Repeat <> 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Repeating schedule.", True, True)

                    Dim TestDailyTermTime As Date 'next termination time for repeating schedule, based on repeat-until

                    'Set the next time this job is supposed to repeat, in case modifying or canceling causes repeat to be disabled.
                    If .RepeatUntil < .RunTime Then
                        'Set to tomorrow.
                        TestDailyTermTime = .NextExecution.Date.AddDays(1).AddSeconds(.RepeatUntil)
                    ' When RepeatUntil is below RunTime, the window ends on the day after the next
                    ' execution. Because that test comes first, a zero RepeatUntil reaches this
                    ' branch only when RunTime is not above zero.
                    ElseIf .RepeatUntil = 0.0# Then 'If blank, repeat FOREVER! Also repeat forever if invalid
                        ' Here, repeating forever means one day ahead, which is later than any
                        ' same-day termination.
                        TestDailyTermTime = Today.AddDays(1)
                    Else
                        TestDailyTermTime = Today.AddSeconds(.RepeatUntil)
                    End If

                    ' Keeps the earlier of the two termination times.
                    If TestDailyTermTime < DailyTermTime Then DailyTermTime = TestDailyTermTime
                End If

                ' Retry handling applies only to failed runs (an aborted relation or invalidated
                ' paths), only in run modes other than normal and history, and not after a cancel.
                If AnyRelationAborted OrElse JobPathsInvalidated > 0 Then
                    If SyncRunMode <> SyncRunModes.NormalJob AndAlso SyncRunMode <> SyncRunModes.History AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.REQUIREMENT_FAILED Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Job failure detected. AnyRelationAborted=" & AnyRelationAborted &
                                ", JobPathsInvalidated=" & JobPathsInvalidated, True, True)

                        ' Retries remain while FailCount is below a non-zero RetryCount. Example:
                        ' RetryCount 3, FailCount 1 and RetryWait 60 set the next run 60 seconds
                        ' from now and FailCount to 2. A zero RetryWait waits 10 minutes, and a
                        ' monitor with more than five failures always waits 10 minutes.
                        If .FailCount < .RetryCount AndAlso .RetryCount <> 0 Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("We have retries remaining.", True, True)

                            If .RetryWait <> 0 Then
                                NextExecution = Now.AddSeconds(.RetryWait)
                            Else
                                NextExecution = Now.AddMinutes(10)
                            End If

                            If SyncObjType = SyncObjectTypes.RealtimeMonitor AndAlso .FailCount > 5 Then
                                NextExecution = Now.AddMinutes(10)
                            End If

                            ' The retry is taken when the schedule has neither a daily termination
                            ' nor a repeat, or when the retry time falls before the termination
                            ' time. Otherwise the run falls through to normal rescheduling.
                            If ((.Flags And SchedulesFlags.UseDailyTermTime) = 0 AndAlso .Repeat = 0) _
                                OrElse (NextExecution < DailyTermTime) Then

                                ' The new fail count is saved with status Waiting. GoTo PostEval
                                ' then skips the status change, the rescheduling and the FailCount
                                ' reset that follow.
                                StatusBeforeCancel = .FailCount + 1S

                                .Status = MonitorStatuses.Waiting
                                .NextExecution = NextExecution
                                .FailCount = StatusBeforeCancel

                                cMELRADEX.cMELRADEXLog.InsertMsg("Schedule/Real-Time Monitor Status=" & .Status, True, True)
                                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)

                                'Rather than add the message to the queue and have someone else
                                ' issue, log it here so that it gets into the alert file
                                ' in case this is a file job or fast backup job.
                                cSyncCommon.LogEvent(EventSeverity.Information,
                                             EventCategory.Backup_66,
                                             MELRADEX_Msg(601, .ScheduleName,
                                                     .NextExecution.ToString, StatusBeforeCancel.ToString),
                                             #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

                                cProgress.SendRecScheduleChanged(DbSchedRecord)

                                'Exit from finally clause so retry queue record not removed.
                                GoTo PostEval
                            End If

                        End If

                    End If

                End If

                ' Default status after a run. The monitor and hold branches below can override it.
                .Status = MonitorStatuses.WaitingToExecute

                If SyncRunMode = SyncRunModes.History OrElse SyncRunMode = SyncRunModes.Interrupt Then
                    cSyncCommon.Reschedule(SevInf, FmtId, ErrMsg, DbSchedRecord, False)
                End If

                If SyncObjType = SyncObjectTypes.RealtimeMonitor Then

                    cMELRADEX.cMELRADEXLog.InsertMsg("Real-Time Monitor SystemShutdown = " & SystemShutdown, True, True)

                    ' A monitor is due again now, or two minutes from now during a system
                    ' shutdown. Its status becomes Waiting on a shutdown cancel, and Hold in every
                    ' other case, including an error end.
                    If SystemShutdown Then
                        ' This causes a JobRunTime message on shutdown, but informs customer
                        ' that monitor is due to start.
                        .NextExecution = Now.AddSeconds(120)
                    Else
                        .NextExecution = Now
                    End If

                    If cSyncCommon.SyncStatus = SyncStsTypes.REQUIREMENT_FAILED Then
                        ' If we are shutting down, set to WAITING
                        '  so we restart on reboot.
                        If SystemShutdown Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Job Package canceling due to SystemShutdown", True, True)

                            .Status = MonitorStatuses.Waiting
                        Else
                            cMELRADEX.cMELRADEXLog.InsertMsg("Job Package canceling due to normal cancel behavior", True, True)

                            .Status = MonitorStatuses.Hold
                        End If
                    Else
                        ' If not quitting, it must be an error.
                        'It currently should be set to WAITING,
                        ' set it to HOLD to not cancel this error.
                        cMELRADEX.cMELRADEXLog.InsertMsg("Job Package canceling for unknown reason. SyncStatus=" & cSyncCommon.SyncStatus.ToString, True, True)

                        .Status = MonitorStatuses.Hold
                    End If

                ElseIf (.Flags And SchedulesFlags.WasOnHold) <> 0 Then
                    'Schedule was forced to run due to a hold.
                    'Override next schedule date of NOW.
                    cMELRADEX.cMELRADEXLog.InsertMsg("Job Package was originally on hold", True, True)

                    ' A schedule that ran while on hold goes back to Hold, and the WasOnHold bit
                    ' is cleared so it applies only once.
                    .Status = MonitorStatuses.Hold
                    .Flags = .Flags And (Not CInt(SchedulesFlags.WasOnHold))
                End If

                ' Runs other than normal and history record last-run figures and compute the next
                ' execution. The figures from the previous run are kept if anything was aborted or
                ' invalidated.
                If SyncRunMode <> SyncRunModes.NormalJob AndAlso SyncRunMode <> SyncRunModes.History Then

                    ' >>> don't reschedule on a cancel. <<<
                    ' If job completed, compute next execute time.

                    'Queue up the next execution of this schedule/monitor.

                    If Not AnyRelationAborted AndAlso JobPathsInvalidated = 0 Then
                        Dim cJobStats As ZendaTec.JobStatistics
                        cJobStats = cProgress.CurrentJobStatistics

                        .LastNumFilesScanned = cJobStats.FilesScanned + cJobStats.FoldersScanned
                        .LastNumFiles = cJobStats.FilesAdded + cJobStats.FilesAltered + cJobStats.FilesDeleted + cJobStats.FilesReplaced +
                                        cJobStats.FoldersAdded + cJobStats.FoldersAltered + cJobStats.FoldersDeleted
                        .LastCompleted = Date.UtcNow
                        .LastDuration = cProgress.JobDuration.TotalSeconds

                        ' Uses the same guard against division by zero as WriteStatistics: the
                        ' duration plus 1 second.
                        .LastBytesPerSecond = cJobStats.BytesCopied / (.LastDuration + 1)
                    End If

                    ' Only schedules with Repeat or SchedInterval set get a new time. Under the
                    ' Cloud category, RescheduleSQL also receives the group and initial-sync rows
                    ' found above.
                    If .Repeat <> 0 OrElse .SchedInterval <> 0 Then
                        If SyncObjType <> SyncObjectTypes.RealtimeMonitor Then
                            If cMELRADEX.ProductCategory = ProductCategories.Cloud Then
                                cSyncCommon.RescheduleSQL(SevInf, FmtId, ErrMsg, DbSchedRecord, SchGroup, toDelete, ForceFullSQLBackup, False)
                            Else
                                cSyncCommon.Reschedule(SevInf, FmtId, ErrMsg, DbSchedRecord, False)
                            End If
                        End If
                    End If

                End If
                ' Reached on every path except the retry. FailCount is reset, and the
                ' InitializeOnService and DoInitialize bits are cleared before the single save.
                .FailCount = 0
                .Flags = (.Flags And (Not CInt(SchedulesFlags.InitializeOnService Or SchedulesFlags.DoInitialize)))

                cMELRADEX.cMELRADEXLog.InsertMsg("Schedule/Real-Time Monitor Status=" & .Status, True, True)
                Call cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)

                ' A non-zero SevInf left by the reschedule calls is logged together with its
                ' category and message.
                If SevInf <> 0 Then
                    cMELRADEX.MELRADEX_ErrClear()
                    cSyncCommon.LogEvent(SevInf, FmtId, ErrMsg,
                                         #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)
                End If

                cProgress.SendRecScheduleChanged(DbSchedRecord)
            End With

        Catch ex As Exception
            ' Errors are logged as a schedule failure, and the method still reaches PostEval.
            MELRADEX_AssertErrAttach(ex, "", "")
            cSyncCommon.LogEvent(EventSeverity.Failure,
                                 EventCategory.Schedule_0, MELRADEX_Msg(603),
                                 #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)
        End Try

' Both the retry jump and the normal end arrive here, so the routine pop and the release of
' LockTables happen once on either path.
PostEval:
        cMELRADEX.MELRADEX_RoutinePop(rl_UpdateStatusAndReschedule)
        cSyncCommon.LockTables.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Returns the 1-based slot for a relation id, or 0 when the id is not part of the run, because
    ''' a VB function that ends without Return yields its type's default. Example: for ids 12, 40
    ''' and 7, id 40 gives slot 2.
    ''' </summary>
    Public Function FindRelIndexFromId(ByVal RelationId As Integer) As Integer

        Dim RelIdx As Integer
        For RelIdx = 0 To m_RelationIds.Count - 1
            If m_RelationIds(RelIdx) = RelationId Then
                Return RelIdx + 1
            End If
        Next
    End Function


    '-----------------------------------------------------------------
    ' Support for public IDisposable to allow deterministic cleanup.
    '-----------------------------------------------------------------
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passes False, meaning the call is not from a finalizer, so the full cleanup path runs.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    '-----------------------------------------------------------------
    ' Destruction is done differently if from the Finalize method.
    ' When from finalize, do not tap on other objects.
    '    Managed objects in the class are freed by way
    '      of garbage collection.
    '-----------------------------------------------------------------
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)

        ' With FromFinalize set to True, only a log line is written and nothing else is touched.
        ' Otherwise the set tears itself down: job log and backup schedule cleanup when relations
        ' are loaded, then Destructor, then EndJournalJobs.
        Try
            If FromFinalize Then
                ' No objects accessing this class
                ' may be touched from this point on.

                cMELRADEX.cMELRADEXLog.InsertMsg("JobItemsSet.Finalize called", True, True)
                Return
            End If

            Dim rl_Dispose As Integer
            rl_Dispose = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.Dispose", -2)

            ' Only a set with loaded relations cleans up its job log and schedule status.
            ' Destructor and EndJournalJobs below run either way.
            If m_NumRelItems > 0 Then
                Dim JbStats As ZendaTec.JobStatistics = cProgress.CurrentJobStatistics

                ' A history or normal run without warnings deletes this execution's job log rows.
                If cProgress IsNot Nothing AndAlso
                   (SyncRunMode = SyncRunModes.History OrElse SyncRunMode = SyncRunModes.NormalJob) AndAlso
                   JbStats.NumWarnings = 0 Then
                    cAdoNet.ExecuteCmd("DelJobLogByExecId", CommandType.StoredProcedure, 600,
                                       New Object() {cSyncCommon.ExecId}, New String() {"@paramExecId"}, Nothing, False)
                End If

                If SyncRunMode = SyncRunModes.History OrElse SyncRunMode = SyncRunModes.NormalJob Then
                    ' In those modes, a backup schedule returns to Waiting with no busy process.
                    ' If WasOnHold is set, it goes to Hold instead; otherwise, if the Delete bit
                    ' is set, it goes to WaitingToExecute. Either bit is cleared once it has been
                    ' handled.
                    If SyncObjType = SyncObjectTypes.Backup Then
                        Try
                            cSyncCommon.LockTables.WaitOne()

                            Dim SchedRecord As SyncDBLib.DBTables.SchedulesRow

                            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

                            SchedRecord = cSyncDBAccess.Tables.Schedules.FindByScheduleId(cSyncCommon.ScheduleId)

                            If SchedRecord Is Nothing Then
                                cMELRADEX.MELRADEX_ErrAttach(1009, MELRADEX_Msg(574,
                                                            CStr(cSyncCommon.ScheduleId)), True, False, -1, False, 0, 0, Nothing, "")
                                cMELRADEX.MELRADEX_ErrRaise()
                            End If

                            With SchedRecord
                                .Status = MonitorStatuses.Waiting
                                .BusyProcessId = 0

                                If (.Flags And SchedulesFlags.WasOnHold) <> 0 Then
                                    .Status = MonitorStatuses.Hold
                                    .Flags = .Flags And (Not CInt(SchedulesFlags.WasOnHold))
                                ElseIf (.Flags And SchedulesFlags.Delete) <> 0 Then
                                    .Status = MonitorStatuses.WaitingToExecute
                                    .Flags = .Flags And (Not CInt(SchedulesFlags.Delete))
                                End If

                                cMELRADEX.cMELRADEXLog.InsertMsg("Schedule/Real-Time Monitor Status=" & .Status, True, True)
                            End With

                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)
                            cProgress.SendRecScheduleChanged(SchedRecord)

                        Catch ex As Exception
                            MELRADEX_AssertErrAttach(ex, "", "")
                        Finally
                            cSyncCommon.LockTables.ReleaseMutex()
                        End Try
                    End If

                End If

            End If

            Call Destructor()

            ' Journaling is stopped on the agents after the relations have been torn down.
            Call EndJournalJobs()

            GC.SuppressFinalize(Me)

            cMELRADEX.MELRADEX_RoutinePop(rl_Dispose)

            ' No objects accessing this class
            ' may be touched from this point on.

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a StopJournaling request to every agent with a connected journal, unless the cancel
    ''' flags ask to leave locks in place. A failure with one agent is recorded, and the next agent
    ''' is still tried.
    ''' </summary>
    Private Sub EndJournalJobs()

        Dim rl_EndJournalJobs As Integer

        Try
            rl_EndJournalJobs = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.EndJournalJobs", -2)

            'Make a private copy of the agent list.
            Dim agents As List(Of MELRADEXComServiceSetLib.ComServiceItem) = ServiceSet.CloneAgentList()

            ' Find the journaling entry for each server
            If (CancelFlags And ZendaTec.CommandRequest.CommandFlags.LeaveLocksInPlace) <> 0 Then
                'Skip attempt to release locks if we are preserving them for next job execution.
                cMELRADEX.cMELRADEXLog.InsertMsg("Preserving Locks - No EndJob will be sent. ", True, True)
                Exit Sub
            End If

            For Each JrnlLinkRecord As MELRADEXComServiceSetLib.ComServiceItem In agents
                If JrnlLinkRecord.JrnlConnected Then
                    Dim MonRequestRecord As New ZendaTec.RequestMonitor
                    MonRequestRecord.Flags = 0 'This stops the journal monitoring
                    MonRequestRecord.JobDisplayId = ServiceSet.JobDisplayId
                    MonRequestRecord.JobId = ServiceSet.JobId
                    MonRequestRecord.RelationId = 0
                    MonRequestRecord.RequestType = ZendaTec.RequestMonitor.RequestTypes.StopJournaling
                    MonRequestRecord.RootIndex = 0
                    MonRequestRecord.RootPath = ""
                    MonRequestRecord.Rules = Nothing
                    MonRequestRecord.StartJournalId = 0
                    MonRequestRecord.StartUSN = 0
                    MonRequestRecord.StopUSN = 0
                    Try
                        JrnlMonRequest(JrnlLinkRecord, MonRequestRecord)
                    Catch ex As Exception
                        MELRADEX_AssertErrAttach(ex, "", "")
                    End Try
                End If

            Next

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_EndJournalJobs)
        End Try

    End Sub

    ''' <summary>
    ''' Closes one monitor interval. It writes an interval statistics row with relation-level
    ''' counts, restarts the interval clock, and logs folder, file and warning totals. When
    ''' ClearStats is True, it also resets the byte counters and relation statistics for the next
    ''' interval. Completed passes False, so the totals remain for the closing entries.
    ''' </summary>
    Public Sub LogBetweenIntervals(Optional ByRef ClearStats As Boolean = True)

        'Called within the NEXT interval's lock.
        ' So we write the PREVIOUS interval's statistics here.
        Dim rl_LogBetweenIntervals As Integer

        Try
            rl_LogBetweenIntervals = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.LogBetweenIntervals", -2)

            ' RelStats is read before WriteStatistics and before the clear below, so the logged
            ' totals belong to the interval that just ended.
            Dim RelStats As ZendaTec.JobStatistics = cProgress.CurrentRelationStatistics

            'If there are file operations under this directory since we last
            ' logged the statistic
            ' Log and save the current static data
            ' Log the current Job level data IF this is the job before VERIFY ended
            Call WriteStatistics(BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Nothing, True)

            ' The interval start time is reset after the row is written, so the next interval
            ' counts from this moment.
            cProgress.SetIntervalStartTime(Date.UtcNow)

            cSyncCommon.LogEvent(EventSeverity.Information,
                                 EventCategory.System_69,
                                 String.Format(MELRADEX_Msg(3530), RelStats.FoldersAdded.ToString("#,##0"),
                                               RelStats.FoldersAltered.ToString("#,##0"), RelStats.FoldersDeleted.ToString("#,##0"),
                                               RelStats.FoldersScanned.ToString("#,##0")),
                                 #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

            cSyncCommon.LogEvent(EventSeverity.Information,
                                 EventCategory.System_69,
                                 String.Format(MELRADEX_Msg(3531),
                                               cMELRADEX.MELRADEX_FormatByteCount(RelStats.BytesCopied, False, False, False),
                                               cMELRADEX.MELRADEX_FormatByteCount(BytesDeleted, False, False, False), RelStats.FilesAdded.ToString("#,##0"),
                                               RelStats.FilesReplaced.ToString("#,##0"), RelStats.FilesAltered.ToString("#,##0"),
                                               RelStats.FilesDeleted.ToString("#,##0"), RelStats.FilesScanned.ToString("#,##0")),
                                 #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

            cSyncCommon.LogEvent(EventSeverity.Information,
                        EventCategory.System_69,
                        String.Format(MELRADEX_Msg(3532),
                                      RelStats.NumWarnings.ToString("#,##0"), RelStats.NumExceptions.ToString("#,##0")),
                        #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", 0)

            If ClearStats Then
                BytesDeleted = 0
                BytesTransmitted = 0

                SourceBytes = 0 ' Actual bytes submitted (not modified)
                SourceBytesForDelta = 0
                LocalDeltaBytes = 0
                DeltaModeBytes = 0

                cProgress.ClearRelationStatistics()
            End If
            RelStats = Nothing

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_LogBetweenIntervals)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the Preview rows of each loaded relation slot under LockTables. Jet takes the Delete
    ''' * form and SQL Server the plain Delete form. Empty slots are skipped, and an error is
    ''' reported without being thrown.
    ''' </summary>
    Public Sub DeleteOldPreviewRecords(ByVal RelationId As Integer)
        Dim rl_DeleteOldPreviewRecords As Integer

        Try
            rl_DeleteOldPreviewRecords = cMELRADEX.MELRADEX_RoutinePush("JobItemsSet.DeleteOldPreviewRecords", -2)

            cSyncCommon.LockTables.WaitOne()

            cProgress.StartInitTask(MELRADEX_Msg(4730), False, True)

            Dim CurrentRelationIndex As Integer
            For CurrentRelationIndex = 1 To UBound(m_RelItems)

                If m_RelItems(CurrentRelationIndex) Is Nothing Then
                    'Skip.
                Else
                    If cAdoNet.IsJet Then
                        cAdoNet.ExecuteCmd("Delete * From Preview where RelationId=" & m_RelItems(CurrentRelationIndex).Id,
                                           CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    Else
                        cAdoNet.ExecuteCmd("Delete Preview where RelationId=" & m_RelItems(CurrentRelationIndex).Id,
                                           CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                    End If

                End If

            Next

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(rl_DeleteOldPreviewRecords)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

End Class
