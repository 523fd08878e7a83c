' Starts and drives change-journal monitoring for the job's relations and removes queue entries
' that a folder scan makes redundant. StartMonitoring starts each relation under
' WriteQueueCollectionLock, then always ends in StartChangeJournals. That routine starts each
' distinct volume's journal once and may request full scans. ReadChangeJournals is then called
' repeatedly to pull journal batches per volume, and it moves the job to pause once nothing is
' left to read or process. The purge routines take cSyncCommon.LockTables and delete matching rows
' both from the cached Queue table and, where rows may not be loaded, directly in the database.
Option Strict Off
Option Explicit On

Imports SyncCommonLib.SyncCommon
Imports System.Threading
Imports ZendaTec
Imports MELRADEXEnumLib

Partial Friend Class SyncWatch
    Implements IDisposable    


    ''' <summary>
    ''' Returns True when CurTime falls inside the interval at IntervalIdx on an enabled weekday.
    ''' Times are seconds from midnight, since they are compared with 24*3600. Weekdays is indexed 1
    ''' to 7 from Sunday, and a value of 1 enables that day. The result stays False unless a branch
    ''' assigns 1, which converts to True.
    ''' </summary>
    Private Function TestIfInInterval(ByVal IntervalIdx As Integer, ByVal CurDate As Date, ByVal CurTime As Double) As Boolean
        Dim intIdx As Integer
        Dim CurInterval As SyncScheduling.TInterval

        Dim lngMELRADEXRoutineIdx As Int32

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.TestIfInInterval", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)
            CurInterval = m_Intervals(IntervalIdx)
            ' Weekday with FirstDayOfWeek.Sunday yields 1 for Sunday through 7 for Saturday,
            ' matching the Weekdays array index.
            intIdx = Weekday(CurDate, FirstDayOfWeek.Sunday)
            ' An EndTime past 86400 means the interval runs over midnight into the next day.
            If CurInterval.EndTime > (24 * 3600) Then
                ' Example: StartTime 79200 and EndTime 93600 (22:00 to 02:00). A CurTime of 3600
                ' is below 93600-86400=7200, so we are in the after-midnight tail. That tail
                ' belongs to the previous day, so on a Monday (index 2) the Sunday flag at index 1
                ' is checked.
                If CurTime < CurInterval.EndTime - (24 * 3600) Then
                    intIdx -= 1
                    ' Stepping back from Sunday (1) wraps to Saturday (7).
                    If intIdx = 0 Then intIdx = 7
                    If CurInterval.Weekdays(intIdx) = 1 Then
                        TestIfInInterval = 1
                    End If
                ElseIf CurTime >= CurInterval.StartTime Then
                    If CurInterval.Weekdays(intIdx) = 1 Then
                        TestIfInInterval = 1
                    End If
                End If
            ElseIf CurTime >= CurInterval.StartTime Then
                If CurTime < CurInterval.EndTime Then
                    If CurInterval.Weekdays(intIdx) = 1 Then
                        TestIfInInterval = 1
                    End If
                End If
            End If
            CurInterval = Nothing
        Catch exc As System.Exception
            MELRADEX_AssertErrAttach(exc, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try

    End Function


    ''' <summary>
    ''' Starts monitoring for every loaded relation while holding WriteQueueCollectionLock. It then
    ''' asks for retries of paths that could not be monitored.
    ''' </summary>
    Private Sub StartMonitoring()
        Dim Idx As Integer
        Dim lngMELRADEXRoutineIdx As Int32

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.StartMonitoring", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)

            WriteQueueCollectionLock.WaitOne()
            ' Logs an informational event only when a locking controller exists and that bit of
            ' JobSet.SchedFlags is set. The error state is cleared first.
            If (g_LockingController IsNot Nothing) AndAlso ((JobSet.SchedFlags And 524288) > 0) Then
                cMELRADEX.MELRADEX_ErrClear()
                cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.SeverityInfo, DorleTra.MELRADEXCommon.EventCategory.EventCategoryINFO, MELRADEX_Msg(6175), #1/1/1900#)
            End If
            With JobSet
                For Idx = 1 To .Count
                    If JobSet.Item(Idx, False) IsNot Nothing Then
                        Call StartMonitoringRelation(Idx)
                    End If
                    ' Stops the loop at the first sign the job is being cancelled with an error.
                    ' The Finally block still runs, so the lock is released and the change
                    ' journals are started.
                    If IsJobCanceling(SyncStsTypes.StatusError) Then Exit Sub
                Next
            End With
            RequestRetryOfNonMonitoredPaths()
        Catch exc As System.Exception
            MELRADEX_AssertErrAttach(exc, "", "")
            Throw
        Finally
            ' Releasing the lock before StartChangeJournals(0) means the journals of all relations
            ' are started without it held. This happens even after an early Exit Sub or an
            ' exception.
            WriteQueueCollectionLock.ReleaseMutex()
            StartChangeJournals(0)
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try
    End Sub


    ''' <summary>
    ''' Lets each loaded relation decide whether it uses change journals. Any error is reported and
    ''' cancels the job with an error status instead of propagating.
    ''' </summary>
    Private Sub SetChangeJournalUse()
        Dim Idx As Integer
        Dim lngMELRADEXRoutineIdx As Int32

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.SetChangeJournalUse", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)

            With JobSet
                For Idx = 1 To .Count
                    If JobSet.Item(Idx, False) IsNot Nothing Then
                        Call JobSet.Item(Idx, False).SetChangeJournalUse()
                    End If
                Next
            End With
        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.Exclamation)
            Me.CancelJob(SyncStsTypes.StatusError)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try
    End Sub


    ''' <summary>
    ''' Starts change journals for all relations when SelectRelIdx is 0, or only for that relation
    ''' index otherwise. Failures cancel the job with an error status.
    ''' </summary>
    Private Sub StartChangeJournals(ByVal SelectRelIdx As Integer)
        Dim Idx As Integer
        Dim RootIdx As Integer
        Dim CurRoot As RootPathItem
        Dim crlVolumes As List(Of VolumeInfo)
        Dim CurVolume As VolumeInfo
        Dim lngMELRADEXRoutineIdx As Int32

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.StartChangeJournals", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)
            ' Volumes are collected first so that a volume shared by several roots or relations
            ' has its journal started only once.
            crlVolumes = New List(Of VolumeInfo)

            With JobSet
                For Idx = 1 To .Count
                    If JobSet.Item(Idx, False) IsNot Nothing Then
                        If SelectRelIdx = 0 OrElse Idx = SelectRelIdx Then
                            If JobSet.Item(Idx, False).UseChangeJournal Then
                                With JobSet.Item(Idx, False).Roots
                                    For RootIdx = 1 To .Count
                                        CurRoot = .Item(RootIdx)
                                        ' Only roots that are both valid and marked for journal
                                        ' use contribute their volume.
                                        If CurRoot.UseChangeJournal AndAlso CurRoot.IsValid Then
                                            If Not crlVolumes.Contains(CurRoot.Volume) Then
                                                crlVolumes.Add(CurRoot.Volume)
                                            End If
                                        End If
                                        CurRoot = Nothing
                                    Next
                                End With
                            End If
                        End If
                    End If
                Next
                For Each CurVolume In crlVolumes
                    CurVolume.StartChangeJournal()
                    ' Each start pushes the earliest queue-processing time to five seconds after
                    ' now in UTC. After the loop, the value reflects the last volume started.
                    m_MinTimeForProcessQueue = Date.UtcNow.AddSeconds(5)
                Next

                ' Full scans are not generated in check-for-files run mode.
                If SyncRunMode <> SyncRunModes.RunModeCheckForFiles Then
                    For Idx = 1 To .Count
                        If JobSet.Item(Idx, False) IsNot Nothing Then
                            If SelectRelIdx = 0 OrElse Idx = SelectRelIdx Then
                                ' Full scans are generated for every selected relation when the
                                ' object type is Datatype. Otherwise only the relation that is
                                ' CurJobItem gets one.
                                If (SyncObjType = MELRADEXEnums.SyncObjectTypes.ObjType_Datatype) OrElse _
                                        (JobSet.Item(Idx, False) Is CurJobItem) Then
                                    Call GenerateNeededFullScan(JobSet.Item(Idx, False))
                                End If
                            End If
                        End If
                    Next
                End If

            End With
        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.Exclamation)
            Me.CancelJob(SyncStsTypes.StatusError)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try

    End Sub

    ''' <summary>
    ''' Reads one round of change-journal entries from each volume that needs it. Returns True when
    ''' at least one read was done that may leave more to read, so the caller can keep calling.
    ''' StartJournalFlush forces every journal-using volume to be read in flush mode. Errors cancel
    ''' the job with an error status and return False.
    ''' </summary>
    Private Function ReadChangeJournals(Optional ByVal StartJournalFlush As Boolean = False) As Boolean

        Dim Idx As Integer
        Dim RootIdx As Integer
        Dim lngMELRADEXRoutineIdx As Int32
        Dim crlVolumes As List(Of VolumeInfo)
        Dim CurVolume As VolumeInfo
        Dim ValidPathFound As Boolean
        Dim WriteQueueTime As DateTime

        ReadChangeJournals = False

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.ReadChangeJournals", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)

            crlVolumes = New List(Of VolumeInfo)
            With JobSet
                For Idx = 1 To .Count
                    If JobSet.Item(Idx, False) IsNot Nothing Then
                        ' ValidPathFound becomes True if any loaded relation has enough paths. If
                        ' none has, nothing is read and only a log line is written.
                        If JobSet.Item(Idx, False).NotEnoughPaths(True) = False Then
                            ValidPathFound = True
                        End If
                        With JobSet.Item(Idx, False).Roots
                            For RootIdx = 1 To .Count
                                With .Item(RootIdx)
                                    If .IsValid AndAlso .UseChangeJournal Then
                                        If StartJournalFlush Then
                                            .Volume.NeedJournalRead = True
                                        End If
                                        If .Volume.NeedJournalRead Then
                                            ' With no active schedule interval, the pending read
                                            ' flag is simply cleared and the volume is skipped, so
                                            ' journal changes outside the schedule are not read in
                                            ' this round.
                                            If ActiveInterval = 0 Then
                                                .Volume.NeedJournalRead = False
                                            Else
                                                If Not crlVolumes.Contains(.Volume) Then
                                                    crlVolumes.Add(.Volume)
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            Next
                        End With
                    End If
                Next
            End With
            If Not ValidPathFound Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Not enough paths active to be productive. ", True, True)
            ElseIf crlVolumes.Count > 0 Then
                For Each CurVolume In crlVolumes
                    With CurVolume
                        ' The branches are tried in order per volume. Datatype jobs always read. A
                        ' flush start reads in flush mode. While flushing, only volumes not yet
                        ' flushed read. Otherwise a volume reads until its stop USN is reached.
                        If SyncObjType = MELRADEXEnums.SyncObjectTypes.ObjType_Datatype Then
                            .ReadChangeJournal(False, False)
                            ReadChangeJournals = True
                        ElseIf StartJournalFlush Then
                            .ReadChangeJournal(True, False)
                            ReadChangeJournals = True
                        ElseIf m_FlushingChangeJournal Then
                            If (Not .JournalFlushed) Then
                                .ReadChangeJournal(False, False)
                                ReadChangeJournals = True
                            End If
                        ElseIf (Not .StopJrnlUSNReached) Then
                            ' Read a batch of entries.
                            If .NextUSNtoRead >= .StopJournalUSN Then
                                .StopJrnlUSNReached = True
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NextUSNtoRead={0} is the stop point, Change Journal will not be read.", .NextUSNtoRead), True, True)
                                End If
                            Else
                                .ReadChangeJournal(False, False)
                                ' After a batch, more reading is reported only while NextUSNtoRead
                                ' is still below StopJournalUSN. Reaching it latches
                                ' StopJrnlUSNReached so later calls skip the volume.
                                If .NextUSNtoRead < .StopJournalUSN Then
                                    ReadChangeJournals = True
                                Else
                                    .StopJrnlUSNReached = True
                                End If
                            End If
                        End If
                    End With
                Next
                ' The job goes to pause only when every condition holds. It must not be a Datatype
                ' job, must not be paused already, must be below error status, and must have read
                ' nothing this round. No further journal reads may be required, the journal work
                ' queue must be empty, no scans may be pending, and no cancel may be in progress.
                ' This check is reached only when at least one volume needed reading.
                If (SyncObjType <> MELRADEXEnums.SyncObjectTypes.ObjType_Datatype) AndAlso _
                   (cSyncCommon.SyncStatus <> SyncStsTypes.StatusPause) AndAlso _
                   (cSyncCommon.SyncStatus < SyncStsTypes.StatusError) AndAlso _
                   (Not ReadChangeJournals) AndAlso _
                   (Not MoreJournalReadsReqd()) AndAlso _
                   (cQueueMgr.JrnlWorkQueueCount(WriteQueueTime) = 0) AndAlso _
                   (NodeItem.NumPendingScans = 0) AndAlso _
                   (Not IsJobCanceling(SyncStsTypes.StatusCanceling)) Then
                    cSyncCommon.SyncStatus = SyncStsTypes.StatusPause
                    ' Entering pause releases any delayed requests into the queue.
                    cQueueMgr.QueueAllDelayedRequests()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("WaitForCompletion set in ReadChangeJournals", True, True)
                    End If
                End If
            End If
        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.Exclamation)
            Me.CancelJob(SyncStsTypes.StatusError)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try

    End Function


    ''' <summary>
    ''' Removes the queue-table entry for a single request, identified by its QID. Runs under
    ''' LockTables. Errors are reported and not rethrown, and the lock is released in Finally even
    ''' after an early Exit Sub.
    ''' </summary>
    Private Sub PurgeQueueDuplicates(ByVal ftRequest As ZendaTec.FileTaskRequest)
        Dim lngMELRADEXRoutineIdx As Int32
        Dim strQID As String
        Dim QueueRow As SyncDBLib.DBTables.QueueRow
        Dim strSQLCmd As String
        Dim DBQueueItemsDeleted As Integer

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.PurgeQueueDuplicates", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)
            cSyncCommon.LockTables.WaitOne()

            With ftRequest
                ' Nothing is done for requests never written to the queue table, or whose QID the
                ' queue manager still uses.
                If Not .InQueueTable Then Exit Sub
                If cQueueMgr.QIDInUse(ftRequest) Then Exit Sub
                strQID = .QID.ToString
                ' A cached row is deleted in memory and the deletion pushed to the database
                ' through the data adapter.
                QueueRow = cSyncDBAccess.Tables.Queue.FindByQID(strQID)
                If QueueRow IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Deleting queue item for SubPath=""" & .Subfolder & .PrimaryFileName & _
                            """, QueueRow.QID=" & strQID, True, True)
                    End If
                    QueueRow.Delete()

                    DBQueueItemsDeleted += 1
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)

                    'Make sure RetryCounter is already decremented.
                    cProgress.RetryCountChanged()
                Else
                    ' When the row is not cached, the delete runs directly against the database.
                    ' SQL Server takes named parameters; the other provider takes positional '?'
                    ' placeholders in the same order and the 'Delete *' form.
                    If cAdoNet.IsSqlServer Then
                        strSQLCmd = "Delete FROM Queue WHERE RelationId=@RelationId AND QID = @QID"
                    Else
                        strSQLCmd = "Delete * FROM Queue WHERE RelationId=? AND QID = ?"
                    End If
                    ' The returned count of affected rows drives the log line and the retry-count
                    ' refresh below.
                    DBQueueItemsDeleted = cAdoNet.ExecuteCmd(strSQLCmd, CommandType.Text, 600, _
                                                             New Object() {JobSet.Item(.IdxRel, False).Id, strQID}, _
                                                             New String() {"@RelationId", "@QID"}, Nothing, False)
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso DBQueueItemsDeleted > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} database Queue items deleted.", DBQueueItemsDeleted), True, True)
                End If
                If DBQueueItemsDeleted > 0 Then
                    'Make sure RetryCounter is already decremented.
                    cProgress.RetryCountChanged()
                End If
            End With
        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.OkOnly)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try


    End Sub


    ''' <summary>
    ''' Purges queued work made redundant by a scan of a folder and its subfolders. The in-memory
    ''' journal queue is always purged. Database rows are purged only when every root of the
    ''' relation is valid. The request's own QID is kept. Errors are reported, not rethrown.
    ''' </summary>
    Private Sub PurgeQueueForFolderAndSubfolderScan(ByVal ftRequest As ZendaTec.FileTaskRequest)

        Dim lngMELRADEXRoutineIdx As Int32
        Dim lngNumDeleted As Integer
        Dim lngDBQueueItemsDeleted As Integer

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.PurgeQueueForFolderAndSubfolderScan", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)

            lngNumDeleted = cQueueMgr.JrnlPurgeForFolder(ftRequest)
            If JobSet.Item(ftRequest.IdxRel, False).Roots.NumValidPaths = JobSet.Item(ftRequest.IdxRel, False).Roots.Count Then
                lngDBQueueItemsDeleted = PurgeQueueEntriesForSubfolders(JobSet.Item(ftRequest.IdxRel, False).Id, _
                                                                            ftRequest.Subfolder, ftRequest.QID.ToString)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If lngNumDeleted > 0 OrElse lngDBQueueItemsDeleted > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} queue items deleted, {1} database queued items deleted.", lngNumDeleted, lngDBQueueItemsDeleted), True, True)
                End If
            End If
            ' Only database deletions trigger the retry-count refresh.
            If lngDBQueueItemsDeleted > 0 Then
                'Make sure RetryCounter is already decremented.
                cProgress.RetryCountChanged()
            End If

        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes every queue row of relation RelId whose path lies at or below Subfolder, except the
    ''' row whose QID is QIDtoKeep. Returns how many were deleted, summed over cached rows and rows
    ''' deleted directly in the database. Unlike the other purge routines it rethrows errors after
    ''' attaching details. LockTables is held throughout.
    ''' </summary>
    Public Function PurgeQueueEntriesForSubfolders(ByVal RelId As Integer, ByVal Subfolder As String, ByVal QIDtoKeep As String) As Integer
        Dim lngMELRADEXRoutineIdx As Int32
        Dim CurRow As SyncDBLib.DBTables.QueueRow
        Dim strPathToComp As String
        Dim strLikePath As String
        Dim lngDBQueueItemsDeleted As Integer
        Dim strSQLCmd As String

        PurgeQueueEntriesForSubfolders = 0

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.PurgeQueueEntriesForSubfolders", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)
            cSyncCommon.LockTables.WaitOne()
            ' Wildcard characters are stripped from Subfolder before "*" is appended, so only a
            ' literal prefix match is done. The match is case-insensitive through upper-casing
            ' both sides.
            strLikePath = cMELRADEX.MELRADEX_RemoveLikeCharacters(Subfolder).ToUpperInvariant & "*"
            ' ToList takes a snapshot, so deleting rows inside the loop does not disturb the
            ' enumeration.
            For Each CurRow In cSyncDBAccess.Tables.Queue.ToList
                If CurRow.RelationId = RelId AndAlso CurRow.QID <> QIDtoKeep Then
                    ' A stored path is split across four columns and is rejoined before comparing.
                    strPathToComp = CurRow.QItemSubPath & CurRow.QItemSubPath2 & CurRow.QItemSubPath3 & CurRow.QItemSubPath4
                    ' A trailing backslash is trimmed. Example: Subfolder "Docs\Sub" gives the
                    ' pattern "DOCS\SUB*". The row paths "Docs\Sub\x.txt" and "Docs\Sub\" (trimmed
                    ' to "Docs\Sub") both match.
                    If Right(strPathToComp, 1) = "\" Then strPathToComp = Mid(strPathToComp, 1, Len(strPathToComp) - 1)
                    If (strPathToComp.ToUpperInvariant Like strLikePath) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting from database QID={0}, RelationId={1}, Path={2}", _
                                                                 CurRow.QID, CurRow.RelationId, strPathToComp), True, True)
                        End If
                        CurRow.Delete()
                        PurgeQueueEntriesForSubfolders += 1
                    End If
                End If
            Next

            ' Cached deletions are pushed before the direct SQL delete. The SQL count then covers
            ' only rows that were not cached, so nothing is counted twice.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)

            If m_UncachedDBQueueEntries Then
                'There might be queue items in the database that were not loaded when partial loading is on.
                strLikePath = cAdoNet.SqlRemoveLikeCharacters(Subfolder)

                ' When the prefix is no longer than the first path column's maximum length, only
                ' QItemSubPath is matched in SQL. Otherwise the four columns are concatenated in
                ' the query.
                If Len(strLikePath) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
                    If cAdoNet.IsSqlServer Then
                        strSQLCmd = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND QItemSubPath LIKE @LikePath + N'%'"
                    Else
                        strSQLCmd = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND QItemSubPath LIKE ? + '%'"
                    End If
                Else
                    If cAdoNet.IsSqlServer Then
                        strSQLCmd = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND " & _
                            "(QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath + N'%'"
                    Else
                        strSQLCmd = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%'"
                    End If
                End If                           
                ' The parameter order must match the '?' placeholders for the non-SQL-Server
                ' provider: relation id, QID to keep, then the path prefix.
                lngDBQueueItemsDeleted = cAdoNet.ExecuteCmd(strSQLCmd, CommandType.Text, 600, _
                                                            New Object() {RelId, QIDtoKeep, strLikePath}, _
                                                            New String() {"@RelationId", "@QIDtoKeep", "@LikePath"}, Nothing, False)

                PurgeQueueEntriesForSubfolders += lngDBQueueItemsDeleted
            End If
        Catch exc As System.Exception
            MELRADEX_AssertErrAttach(exc, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)            
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Function


    ''' <summary>
    ''' Purges queue entries that sit directly inside the request's folder, not in its subfolders.
    ''' Entries whose file part is "*" are kept, as is the request's own QID. The in-memory journal
    ''' queue is always purged. Database rows are purged only when the request is in the queue
    ''' table. Errors are reported, not rethrown.
    ''' </summary>
    Private Sub PurgeQueueForSingleFolder(ByVal ftRequest As ZendaTec.FileTaskRequest)
        Dim lngMELRADEXRoutineIdx As Int32
        Dim CurId As Guid
        Dim strIdToCompare As String
        Dim DBQueueItemsDeleted As Integer
        Dim DBQItemTaskPath As String
        Dim DBQItemFolder As String
        Dim DBQItemFile As String
        Dim DBQItemLikePath As String
        Dim lngNumDeleted As Integer
        Dim lngDBQueueItemsDeleted As Integer
        Dim QueueRow As SyncDBLib.DBTables.QueueRow

        Try
            lngMELRADEXRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.PurgeQueueForSingleFolder", MELRADEXMsgManager4.MELRADEXRoutinePriorities.MinPriority)
            cSyncCommon.LockTables.WaitOne()
            lngNumDeleted = cQueueMgr.JrnlPurgeForFolder(ftRequest)
            If ftRequest.InQueueTable Then
                CurId = ftRequest.QID
                strIdToCompare = CurId.ToString
                DBQItemLikePath = ftRequest.Subfolder.ToUpperInvariant
                For Each QueueRow In cSyncDBAccess.Tables.Queue.ToList
                    If QueueRow.RelationId = JobSet.Item(ftRequest.IdxRel, False).Id AndAlso QueueRow.QID <> strIdToCompare Then
                        DBQItemTaskPath = QueueRow.QItemSubPath & QueueRow.QItemSubPath2 & QueueRow.QItemSubPath3 & QueueRow.QItemSubPath4
                        ' A path ending in a backslash is itself a folder entry with an empty file
                        ' part. Other paths are split into folder and file.
                        If Right(DBQItemTaskPath, 1) <> "\" Then
                            DBQItemFolder = cMELRADEX.MELRADEX_GetDirFromPath(DBQItemTaskPath, True)
                            DBQItemFile = cMELRADEX.MELRADEX_GetFileFromPath(DBQItemTaskPath)
                        Else
                            DBQItemFolder = DBQItemTaskPath
                            DBQItemFile = ""
                        End If
                        ' The folder part must equal the request's subfolder exactly, ignoring
                        ' case, so entries in deeper subfolders do not match here.
                        If DBQItemFolder.ToUpperInvariant = DBQItemLikePath AndAlso DBQItemFile <> "*" Then
                            QueueRow.Delete()
                            DBQueueItemsDeleted += 1
                        End If
                    End If
                Next
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                If m_UncachedDBQueueEntries Then
                    'There might be queue items in the database that were not loaded when partial loading is on.
                    DBQItemLikePath = cAdoNet.SqlRemoveLikeCharacters(ftRequest.Subfolder)

                    Dim SqlCmd As String
                    ' The SQL filter mirrors the in-memory test. Example with a prefix of "Docs\":
                    ' "Docs\a.txt" is deleted. "Docs\Sub\b.txt" is kept because it matches the
                    ' '%\%' exclusion. "Docs\*" is kept because it ends in '*'.
                    If Len(DBQItemLikePath) <= cSyncDBAccess.Tables.Queue.QItemSubPathColumn.MaxLength Then
                        If cAdoNet.IsSqlServer Then
                            SqlCmd = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND " & _
                                "QItemSubPath LIKE @LikePath + N'%' AND (Not QItemSubPath LIKE @LikePath2 + N'%\%') "
                            SqlCmd &= "AND Right(QItemSubPath, 1) <> '*' "
                        Else
                            SqlCmd = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND " & _
                                "QItemSubPath LIKE ? + '%' AND (Not QItemSubPath LIKE ? + '%\%') "
                            SqlCmd &= "AND Right(QItemSubPath, 1) <> '*'"
                        End If
                    Else
                        If cAdoNet.IsSqlServer Then
                            SqlCmd = "DELETE FROM Queue WHERE RelationId=@RelationId And QID<>@QIDtoKeep AND " & _
                                "(QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath + N'%' AND (Not (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE @LikePath2 + N'%\%') "
                            SqlCmd &= "AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) <> '*' "
                        Else
                            SqlCmd = "DELETE * FROM Queue WHERE RelationId=? And QID<>? AND " & _
                                "(QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%' AND (Not (QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4) LIKE ? + '%\%') "
                            SqlCmd &= "AND Right((QItemSubPath + QItemSubPath2 + QItemSubPath3 + QItemSubPath4), 1) <> '*'"
                        End If
                    End If
                    ' The prefix is passed twice because the positional provider needs a separate
                    ' placeholder for the LIKE and for the NOT LIKE.
                    lngDBQueueItemsDeleted = cAdoNet.ExecuteCmd(SqlCmd, CommandType.Text, 600, _
                                                                New Object() {JobSet.Item(ftRequest.IdxRel, False).Id, strIdToCompare, DBQItemLikePath, DBQItemLikePath}, _
                                                                New String() {"@RelationId", "@QIDtoKeep", "@LikePath", "@LikePath2"}, Nothing, False)
                    DBQueueItemsDeleted += lngDBQueueItemsDeleted
                End If
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If lngNumDeleted > 0 OrElse DBQueueItemsDeleted > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} queue items deleted, {1} database queued items deleted.", lngNumDeleted, DBQueueItemsDeleted), True, True)
                End If
            End If
            If DBQueueItemsDeleted > 0 Then
                'Make sure RetryCounter is already decremented.
                cProgress.RetryCountChanged()
            End If

        Catch exc As System.Exception
            AssertDebugNotify(exc, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lngMELRADEXRoutineIdx)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    Private Sub StopMonitoring()


    End Sub

    ''' <summary>
    ''' Brings the monitor-retry alarm forward to the root's next retry time when that time is
    ''' earlier than the alarm now set. A later retry time leaves the alarm unchanged.
    ''' </summary>
    Friend Sub TriggerPathRetry(ByVal RootPath As RootPathItem)
        With RootPath
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("TriggerPathRetry for " & .ComService.DisplayName(True) & .Path, True, True)
            If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) > .NextPathRetryTime Then
                AddAlarm(.NextPathRetryTime, EnumTimerAlarms.AlarmMonitorRetry)
            End If
        End With

    End Sub

End Class
