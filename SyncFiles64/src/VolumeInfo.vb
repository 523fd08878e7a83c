' Keeps the state of one volume (a drive or share) that sync root paths live on. It loads the
' volume's attributes through the root's com service, and it drives reading of that volume's
' change journal for every relation with a root on it. Each relation gets a USNStatus record, kept
' in a sorted list keyed by relation index and guarded by one lock. PrepChangeJournal loads the
' saved journal id and USN and decides whether a full scan is needed. StartChangeJournal and
' ReadChangeJournal then request journal reads, while USNProcessingComplete, ProcessCompletedUSNs
' and CkptChangeJournal move and persist the restart USN as queued work finishes. Attach must run
' before the attribute properties, because Validate raises until it succeeds.
Imports DorleTra
Imports DorleTra.MELRADEXCommon.EventCategory
Imports DorleTra.MELRADEXCommon.EventSeverity
Imports MELRADEXDBLib4.MELRADEXDBCommon
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports MELRADEXMsgCodes
Imports MELRADEXMsgManager4
Imports QuaroTo
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon.SyncRunModes


''' <summary>
''' One instance serves every relation whose roots sit on the same volume. Journal state that is
''' shared by all of them (journal id, stop USN, last journal query) lives in fields, and the state
''' for each relation lives in USNStatus records. Dispose only drops the root and server references.
''' </summary>
Friend Class VolumeInfo
    Implements IDisposable

    ''' <summary>
    ''' Attach replaces this with a name built from the server and drive. Every routine push uses it
    ''' as a prefix, so log entries from different volumes can be told apart.
    ''' </summary>
    Private ModuleName As String = "VolumeInfo"
    ''' <summary>
    ''' Bit values tested against the volume's flag word from the volume information query. They
    ''' match the Windows file system flags that GetVolumeInformation returns. Only some of them are
    ''' read by the properties below.
    ''' </summary>
    Private Enum VolumeFlags
        FILE_CASE_SENSITIVE_SEARCH = &H1
        FILE_CASE_PRESERVED_NAMES = &H2
        FILE_UNICODE_ON_DISK = &H4
        FILE_PERSISTENT_ACLS = &H8
        FILE_FILE_COMPRESSION = &H10
        FILE_VOLUME_QUOTAS = &H20
        FILE_SUPPORTS_SPARSE_FILES = &H40
        FILE_SUPPORTS_REPARSE_POINTS = &H80
        FILE_SUPPORTS_REMOTE_STORAGE = &H100
        FILE_VOLUME_IS_COMPRESSED = &H8000
        FILE_SUPPORTS_OBJECT_IDS = &H10000
        FILE_SUPPORTS_ENCRYPTION = &H20000
        FILE_NAMED_STREAMS = &H40000
    End Enum

    ''' <summary>
    ''' Exposes the error code of the last volume information query, cast to APIErrors. After the
    ''' fallback paths in Attach or Refresh it reflects a freshly created info object.
    ''' </summary>
    Friend ReadOnly Property VolumeInfoErrorCode() As APIErrors
        Get
            Return CType(m_DrvInfo.ErrorCode, APIErrors)
        End Get
    End Property

    ''' <summary>
    ''' The journal id this volume currently reads from. It is 0 until PrepChangeJournal or
    ''' StartChangeJournal sets it, and DropRelationsFromVolume resets it to 0.
    ''' </summary>
    Friend ReadOnly Property JournalId() As Long
        Get
            Return m_JournalId
        End Get
    End Property
    ''' <summary>
    ''' Journal progress for one relation on this volume. StartUSN is where reading resumes.
    ''' USNtoCheckpoint is the highest USN whose work is known to be finished. The Checkpointed
    ''' fields mirror what was last written to the control values, so unchanged values are not
    ''' written again.
    ''' </summary>
    Private Class USNStatus
        Public Property VolumeName() As String
        Public RelIdx As Integer
        Public JournalId As Long
        Private _USNtoCheckpoint As Long
        Public CheckpointedJournalId As Long
        Public CheckpointedUSN As Long
        Public StartUSN As Long
        Public MaxJrnlScanBytes As Long
        Public USNEventTime As Date
        Public LastAltered As Date
        ''' <summary>
        ''' Finished USNs that could not be checkpointed yet because older queued work still
        ''' existed. The sorted list keeps the keys ascending, so First is always the oldest pending
        ''' entry.
        ''' </summary>
        Public CompletedUSNs As SortedList(Of Long, Date)

        Public Property USNtoCheckpoint() As Long
            Get
                Return _USNtoCheckpoint
            End Get
            Set(ByVal value As Long)
                ' Assigning the same value is a no-op, so only real changes reach the log.
                If value <> _USNtoCheckpoint Then
                    _USNtoCheckpoint = value
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("VolumeName={0}, USNtoCheckpoint=0x{1:x}", VolumeName, USNtoCheckpoint), True, True)
                    End If
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Starts True. While it is True, USNProcessingComplete discards completion reports, because
    ''' the stop point of the startup read is not known yet. PrepChangeJournal and ReadChangeJournal
    ''' clear it.
    ''' </summary>
    Private m_PreparingJournal As Boolean = True
    Private m_JournalId As Long
    ''' <summary>
    ''' Long.MaxValue means no stop point has been set. SetStopJournalUSN acts only while this
    ''' sentinel is present, and SaveUSNForFullScan puts it back.
    ''' </summary>
    Private m_StopJournalUSN As Long = Long.MaxValue
    Private m_StopJournalUSNReached As Boolean
    Private m_JournalFlushed As Boolean = False
    Private m_JrnlRoot As RootPathItem
    Private m_LastJrnlQuery As ResponseQueryJournal

    ''' <summary>
    ''' Keyed by relation index (the JobSet index). Every read or change of this list or its records
    ''' is done under m_LockUSNStatusList. Monitor locks are re-entrant, so the nested SyncLock
    ''' blocks in ProcessCompletedUSNs do not deadlock when it is called from inside another locked
    ''' method.
    ''' </summary>
    Private m_USNstatusList As New SortedList(Of Integer, USNStatus)
    Private m_LockUSNStatusList As New Object
    Public Property NeedJournalRead As Boolean
    ''' <summary>
    ''' Where the next journal read request starts when its caller asks for it. StartChangeJournal
    ''' sets it, and ReadChangeJournal replaces it with the old stop point when it resumes after a
    ''' reset.
    ''' </summary>
    Public Property NextUSNtoRead As Long

    Public ReadOnly Property StopJournalUSN() As Long
        Get
            Return m_StopJournalUSN
        End Get
    End Property

    Public Property LastJournalEventTime As Long = 0

    Public Property JournalFlushed() As Boolean
        Get
            Return m_JournalFlushed
        End Get
        Set(ByVal value As Boolean)
            m_JournalFlushed = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to True can end the journal phase of the whole sync. If the object type is not
    ''' 2, the status is below WaitForCompletion and no scans are pending, every journal-using root
    ''' of every job is checked. Only when no volume still has its stop USN unreached does the
    ''' status move to WaitForCompletion and the queues get flushed and signalled. Setting it to
    ''' False only stores the flag.
    ''' </summary>
    Public Property StopJrnlUSNReached() As Boolean
        Get
            Return m_StopJournalUSNReached
        End Get
        Set(ByVal value As Boolean)
            m_StopJournalUSNReached = value
            If m_StopJournalUSNReached Then
                If SyncObjType <> 2 _
                        AndAlso cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.WaitForCompletion _
                        AndAlso NodeItem.NumPendingScans = 0 Then
                    Dim Active As Boolean = False
                    ' JobSet and the Roots collections are indexed from 1. Empty job slots are
                    ' skipped.
                    For JobId As Integer = 1 To JobSet.Count
                        If JobSet(JobId) IsNot Nothing Then
                            With JobSet(JobId)
                                ' The first root found whose volume has not reached its stop USN
                                ' ends both loops. One lagging volume is enough to keep the sync
                                ' in its current state.
                                For RootNum As Integer = 1 To .Roots.Count
                                    With .Roots.Item(RootNum)
                                        If .UseChangeJournal Then
                                            If .Volume.StopJrnlUSNReached = False Then
                                                Active = True
                                                Exit For
                                            End If
                                        End If
                                    End With
                                Next
                                If Active Then Exit For
                            End With
                        End If
                    Next
                    ' The status and pending-scan tests are repeated after the loop, so the status
                    ' is not moved if either one changed while the loop ran.
                    If Active = False _
                            AndAlso cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.WaitForCompletion _
                            AndAlso NodeItem.NumPendingScans = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Setting WaitForCompletion in StopJrnlUSNReached", True)
                        cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.WaitForCompletion
                        ' Delayed requests are released into the queues before the work event is
                        ' set. The remaining work then drains before completion is detected.
                        cQueueMgr.QueueAllDelayedRequests()
                        ' Wait for the queues to become empty
                        cQueueMgr.JrnlWorkQueued.Set()
                        cSyncWatch.SignalWorkIsReady()
                    End If
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Server() As MELRADEXServerItem
        Get
            Server = m_Server
        End Get
    End Property

    ''' <summary>
    ''' Run once for each relation before journal reading starts. It creates or reuses the USNStatus
    ''' for RelIdx, loads the saved journal id and USN, and picks the root on this volume to query
    ''' through. It then compares the saved position with the live journal and either accepts it or
    ''' requests a full scan with a reason flag. Returns False when no valid root is found or when
    ''' anything throws. In the error case every root on the volume is also marked for invalidation.
    ''' </summary>
    Public Function PrepChangeJournal(ByVal RelIdx As Integer) As Boolean
        Dim PrevModule As Integer
        Dim Result As Boolean = False
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".PrepChangeJournal", MELRADEX_ACTION_NO_ERROR)
                ' Resets the volume-wide stop state, so a read that follows does not stop at an
                ' end point left over from an earlier run.
                m_PreparingJournal = False
                m_StopJournalUSN = Long.MaxValue
                m_StopJournalUSNReached = False
                Dim UStatus As USNStatus = Nothing
                Dim Idx As Integer
                SyncLock m_LockUSNStatusList
                    ' Re-preparing an existing relation keeps its record but drops any completions
                    ' that were waiting, because they belonged to the earlier read.
                    If m_USNstatusList.TryGetValue(RelIdx, UStatus) = False Then
                        UStatus = New USNStatus With {.VolumeName = Me.VolumeName, .RelIdx = RelIdx, .CompletedUSNs = New SortedList(Of Long, Date)}
                        m_USNstatusList.Add(RelIdx, UStatus)
                    Else
                        UStatus.CompletedUSNs.Clear()
                    End If
                End SyncLock
                Dim JobId As Integer = JobSet(RelIdx).Id
                With UStatus
                    ' Saved values are keyed by job id and VolumeKey. For example, job 5 on server
                    ' id 3, drive C:\ gives the key "Jrnl.5.3.C:\". A default of 0 means that no
                    ' journal was ever recorded, which forces the first-scan branch below.
                    .JournalId = cSyncDBAccess.ControlValueGet("Jrnl." & JobId.ToString & "." & VolumeKey, 0L, New Date(1900, 1, 1), New Date(1900, 1, 1))
                    .CheckpointedJournalId = .JournalId
                    If .JournalId = 0L Then
                        .StartUSN = 0L
                    Else
                        .StartUSN = cSyncDBAccess.ControlValueGet("USN." & JobId.ToString & "." & VolumeKey, 0L, .LastAltered, .USNEventTime)
                        ' An odd saved USN is treated as invalid and reset to 0. Unless a later
                        ' branch takes over first, that value then leads to the
                        ' ImportJrnlUSNStartInitial scan below.
                        If (.StartUSN Mod 2L) <> 0L Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg( _
                                    String.Format("StartUSN forced to zero as saved value 0x{0:x} is invalid", .StartUSN), True)
                            .StartUSN = 0L
                        End If
                    End If
                    .USNtoCheckpoint = .StartUSN
                    .CheckpointedUSN = .StartUSN
                    ' The default is no limit. A limit is set only when both a journal id and a
                    ' USN were saved, and the relation's last full scan took between 0.1 seconds
                    ' and one day.
                    .MaxJrnlScanBytes = Long.MaxValue
                    If .StartUSN <> 0 AndAlso .JournalId <> 0 Then
                        Dim Rel As JobItem = JobSet(RelIdx)
                        ' Relations with a multi-way rule that do not save history keep the
                        ' unlimited scan size, so their backlog is always read from the journal.
                        If Rel.HasMultiWayRule AndAlso Rel.SavesHistory = False Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("MaxJrnlScanBytes set to max because multi-way rule is present without saving history. ", True, True)
                            UStatus.MaxJrnlScanBytes = Long.MaxValue
                        ElseIf Rel.LastFullScanDuration > 0.1 _
                                AndAlso Rel.LastFullScanDuration < 24 * 60 * 60 Then
                            ' ImporthJrnlBytesPerSecond is the Journal bytes read by SyncFiles64 during the initial processing of a relation
                            ' on the V12.4 sync server, as measured during a live sync session.  It is used to determine
                            ' the amount of time it would take to scan the remaining journal to complete the ImportJrnlUSNStart scan.
                            ' If the estimated time it too long, then SyncFiles will generate a full scan. 
                            ' The value provided below has proven to be valid up to a journal size of 4 Gigabytes.  It is possible that
                            ' the ImportJrnlBytesPerSecond or the more fundamental JrnlReadRequestDuration may change from one release of SyncFiles
                            ' to another.  It is possible that disk read improvements over the years may affect the previously calculated value.
                            Dim JrnlBytesPerSecond As Double = 238095
                            ' The estimated bytes that can be read in the time of one full scan.
                            ' For example, a 600 second scan gives 600 × 238,095 = 142,857,000
                            ' bytes. A 2 second scan gives 476,190 bytes, which the next lines
                            ' raise to the 1,048,576-byte floor.
                            Dim EstMaxJrnlScanBytes As Double = Rel.LastFullScanDuration * JrnlBytesPerSecond
                            If EstMaxJrnlScanBytes > Long.MaxValue Then EstMaxJrnlScanBytes = Long.MaxValue
                            If EstMaxJrnlScanBytes < (1024 * 1024) Then EstMaxJrnlScanBytes = 1024 * 1024
                            UStatus.MaxJrnlScanBytes = CLng(EstMaxJrnlScanBytes)
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Relation='{0}', RelIdx={1:n0}, LastFullScanDuration={2}, JrnlBytesPerSecond={3:n0}, MaxJrnlScanBytes={4:n0}", _
                                    Rel.Name, RelIdx, Rel.LastFullScanDuration, JrnlBytesPerSecond, UStatus.MaxJrnlScanBytes), True, True)
                        End If
                    End If
                End With
                ' The last valid root of this relation on this volume wins, and its com service is
                ' used for every journal call that follows.
                m_JrnlRoot = Nothing
                ' While preparing the journal, we grab the JrnlQueryJournal of a root path that uses it.
                With JobSet(RelIdx)
                    For Idx = 1 To .Roots.Count
                        If .Roots(Idx).Volume Is Me AndAlso .Roots.Item(Idx).IsValid Then
                            m_JrnlRoot = .Roots.Item(Idx)
                        End If
                    Next
                End With
                ' Exit Try leaves Result as False, so the caller sees that journal preparation did
                ' not succeed.
                If m_JrnlRoot Is Nothing Then
                    ' Change Journals are not supported on this volume or none are attached
                    Exit Try
                End If
                m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, True)
                If m_LastJrnlQuery.ExData Is Nothing = False Then
                    Throw m_LastJrnlQuery.ExData.CreateMELRADEXException(cMELRADEX)
                End If
                Dim JQ As ResponseQueryJournal = m_LastJrnlQuery
                ' Room left before the journal reaches its maximum size. It is used in the growth
                ' test that follows.
                Dim UnusedSize As Long = JQ.MaximumSize - JQ.JournalSize
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MaxJrnlScanBytes={0:n0}, BytesToRead={1:n0}, UnusedSize={2:n0}", UStatus.MaxJrnlScanBytes, _
                        JQ.USNCurrentEnd - UStatus.StartUSN, UnusedSize), True, True)
                ' The journal is grown when its oldest entry is under a day old and less than 128
                ' MiB is free, or when its maximum is under 128 MiB. Either case suggests that
                ' entries could be lost before they are read.
                If (JQ.AgeOldest.TotalDays < 1 AndAlso UnusedSize < 128 * 1024 * 1024) _
                        OrElse JQ.MaximumSize < 128 * 1024 * 1024 Then
                    ' Increase the journal size
                    Dim NewJrnlSize As Long = JQ.MaximumSize + 128 * 1024 * 1024
                    ' When the journal covers more than a quarter day, one day's worth of growth
                    ' is added. For example, max 64 MiB, size 60 MiB and age 0.5 day give 64 + 128
                    ' + 120 = 312 MiB, which ExpandJournal then rounds.
                    If JQ.AgeOldest.TotalDays > 0.25 Then
                        NewJrnlSize += CLng(JQ.JournalSize / JQ.AgeOldest.TotalDays)
                    End If
                    ExpandJournal(NewJrnlSize, m_LastJrnlQuery)
                    ' Growing the journal is always followed by a full scan on every relation of
                    ' the volume. The scan also moves each StartUSN to the current end.
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.JrnlSizeExceeded)
                End If
                If m_JournalId = 0 _
                        Then m_JournalId = JQ.JournalId
                ' Only the first matching branch runs, so the order sets precedence. In order: no
                ' saved journal id, a forced root scan, no saved USN, a changed journal id, a
                ' saved USN past the end, a USN already purged, and a backlog larger than
                ' MaxJrnlScanBytes. Every branch except the purged case sets m_JournalId before
                ' requesting its scan, because GenerateScanForAllJobsOnVolume copies m_JournalId
                ' into every record.
                If UStatus.JournalId = 0L Then
                    ' Scan must occur
                    m_JournalId = JQ.JournalId
                    Dim Flags = RequestFlags.ImportJrnlUSNStart
                    ' Relations flagged to compare by the new file id get the sync-id variant of
                    ' the first scan.
                    If (m_JrnlRoot.RelItem.Flags And Relationgs_Active.UseNewFileIdForCompare _
                            ) <> 0 Then Flags = RequestFlags.ImportJrnlUSNStartSyncId
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, Flags)
                ElseIf (m_JrnlRoot.RelItem.Flags And Relationgs_Active.ForceFirstRootScan) <> 0 Then
                    ' New root, an entire scan is requested
                    m_JournalId = JQ.JournalId
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.ImportJrnlUSNStart)
                ElseIf UStatus.StartUSN = 0 Then
                    ' No saved USN, so let's delay so we can start processing right now.
                    m_JournalId = JQ.JournalId
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.ImportJrnlUSNStartInitial)
                ElseIf UStatus.JournalId <> JQ.JournalId Then
                    ' If the journal was reset, 
                    ' we need to check the entire system for changes since we could have 
                    ' just recovered from a disk or system crash
                    m_JournalId = JQ.JournalId
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.AddJrnlReset)
                ElseIf UStatus.StartUSN > JQ.USNCurrentEnd Then
                    ' The current position has been jumped!  
                    ' This can happen ONLY with an invalid automatic saved restart address.  
                    ' Therefore, there must be a full scan which will also reset the saved restart position.
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.SystemError)
                ElseIf UStatus.StartUSN <= JQ.FirstUSN Then
                    ' The current USN position in the journal is no longer available in the journal.
                    AttemptedToReadOldUSN(UStatus.StartUSN)
                ElseIf (JQ.USNCurrentEnd - UStatus.StartUSN) > UStatus.MaxJrnlScanBytes Then
                    ' The current position is so far back from the end of the journal 
                    ' that the resources needed to create the changes may took too long to restart SyncFiles
                    ' On the second server, we use the old transition scan method
                    GenerateScanForAllJobsOnVolume(JQ.USNCurrentEnd, RequestFlags.UseOldTransitionScan)
                End If
                ' When a full root scan is already pending, every relation on the volume skips its
                ' backlog and starts at the current journal end. The scan covers any changes made
                ' before that point.
                If m_JrnlRoot.RelItem.RootNode.ScanFullPendingForNode Then
                    ' On startup, the other root may be ready to start the scan.  It will signal when ready
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Will read from the current journal location since a root scan is pending. ", True)
                    SyncLock m_LockUSNStatusList
                        For Each UStatus In m_USNstatusList.Values
                            UStatus.JournalId = m_JournalId
                            UStatus.StartUSN = JQ.USNCurrentEnd
                        Next
                    End SyncLock
                End If
                Result = True
            Catch ex As Exception
                ' Any failure here marks every root on this volume for invalidation, so no
                ' relation reads a journal that could not be prepared.
                AssertDebugNotify(ex, MELRADEX_Msg(SYNC_ERR_GEN_CANTREADJRNL), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
                InvalidateAllRootsOnVolume()
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
        Return Result

    End Function

    ''' <summary>
    ''' Sets InvalidateRequested on every root that lies on this volume, in every relation that has
    ''' a USNStatus here. It then has the watcher recheck all relations, which handles those flags.
    ''' </summary>
    Private Sub InvalidateAllRootsOnVolume()
        SyncLock m_LockUSNStatusList
            For Each USNstatus As USNStatus In m_USNstatusList.Values
                With JobSet(USNstatus.RelIdx)
                    For idx As Integer = 1 To .Roots.Count
                        If .Roots(idx).Volume Is Me Then
                            .Roots(idx).InvalidateRequested = True
                        End If
                    Next
                End With
            Next
        End SyncLock
        ' The rest just has rarely-needed error checking.  Not critical.
        cSyncWatch.CheckAllRelationsForInvalidPaths()
    End Sub

    ''' <summary>
    ''' The default indexer returns the saved start USN of a relation. The SortedList indexer throws
    ''' when RelIdx has no record, so it must not be called before PrepChangeJournal has run for
    ''' that relation.
    ''' </summary>
    Default Friend ReadOnly Property StartUSNforRelation(ByVal RelIdx As Integer) As Long

        Get
            Dim result As Long
            SyncLock m_LockUSNStatusList
                result = m_USNstatusList(RelIdx).StartUSN
            End SyncLock
            Return result
        End Get
    End Property

    Public Sub StartChangeJournal()

        ' Starts reading the change journal.
        ' Scanning has been completed through the USN listed in the database table.
        ' Any changes which occurred after that USN will have to be logged again into the change journal
        ' and will be processed.
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".StartChangeJournal", MELRADEX_ACTION_NO_ERROR)
                Dim IsValidRootPath As Boolean
                SyncLock m_LockUSNStatusList
                    For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                        Dim UStatus As USNStatus = KVP.Value
                        ' If there is more than one relation, we must choose the highest journal id
                        ' If there were two journal ids, we cannot handle that yet, other than using the latest one
                        ' The earlier one would simply have to do without a read pool id.
                        If UStatus.JournalId > m_JournalId Then m_JournalId = UStatus.JournalId
                        With JobSet(UStatus.RelIdx)
                            For Idx As Integer = 1 To .Roots.Count
                                ' The last valid root on this volume that uses the change journal
                                ' becomes m_JrnlRoot. Offline roots are only logged.
                                If .Roots(Idx).Volume Is Me AndAlso .Roots(Idx).UseChangeJournal Then
                                    If .Roots(Idx).IsValid Then
                                        IsValidRootPath = True
                                        m_JrnlRoot = .Roots(Idx)
                                    Else
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to start Change Journal because the root path is offline. Path={0}", .Roots(Idx)(False)), True)
                                    End If
                                End If
                            Next
                        End With
                    Next

                    If IsValidRootPath = False Then
                        ' A valid scan has not been made of a value root path on this volume. 
                        cMELRADEX.cMELRADEXLog.InsertMsg("No valid root path was found on volume. ", True)
                        ' Leaving here skips the read entirely. The lock is released and the
                        ' Finally block still pops the routine.
                        Exit Sub
                    End If

                    ' Keeps the smallest StartUSN among records with the current journal id, and
                    ' treats 0 as unset so a later record can replace it. For example, starts
                    ' 0x3000 and 0x1000 give 0x1000, so no relation misses entries. Each relation
                    ' then skips already-finished USNs through CanProcessUSN.
                    NextUSNtoRead = 0L
                    'Choose the largest startusn for additional relations
                    For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                        Dim UStatus As USNStatus = KVP.Value
                        If UStatus.JournalId = m_JournalId Then
                            If UStatus.StartUSN < NextUSNtoRead _
                                    OrElse NextUSNtoRead = 0 Then
                                NextUSNtoRead = UStatus.StartUSN
                            End If
                        End If
                    Next
                End SyncLock
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting JournalId=0x{0:x}, NextUSNtoRead=0x{1:x}", m_JournalId, NextUSNtoRead), True)
                ' NeedJournalRead must be True, or ReadChangeJournal does nothing without
                ' ResetStopAtCurLocation. Passing UseNextUSNtoRead makes the request start at the
                ' USN chosen above.
                NeedJournalRead = True
                ReadChangeJournal(False, True)
                ' The start event is logged only when a journal query has been stored and reports
                ' a non-zero size. The bytes-to-read figure is the current end minus
                ' NextUSNtoRead.
                If m_LastJrnlQuery IsNot Nothing AndAlso m_LastJrnlQuery.JournalSize > 0 Then
                    Dim Message As String = String.Format("Change Journal Started on [{0}]{1}:, " & _
                            "Journal Area Size={2}, Bytes to Read={3}, Maximum Size={4} ", _
                            m_JrnlRoot.ComService.DisplayName(False), m_DrivePath.Substring(0, 1), _
                            cMELRADEX.MELRADEX_ByteCountToString(m_LastJrnlQuery.JournalSize), _
                            cMELRADEX.MELRADEX_ByteCountToString(m_LastJrnlQuery.USNCurrentEnd - NextUSNtoRead), _
                            cMELRADEX.MELRADEX_ByteCountToString(m_LastJrnlQuery.MaximumSize))
                    If m_LastJrnlQuery.AgeOldest.TotalSeconds > 0 Then
                        Message &= String.Format(", Age of oldest entry={0}", MELRADEXCommon.TimeSpanDisplay(m_LastJrnlQuery.AgeOldest))
                    End If
                    cSyncCommon.LogEvent(ASTYP_DTL, ACAT_USNJRNLSTART, Message, DteMM0, m_DrivePath, True, _
                            m_JrnlRoot.ComService.DisplayName(False), False, 0, 0.0, m_JrnlRoot.RelItem.Id, _
                            False, True, -1, m_JrnlRoot.PathNum, 0, _
                            String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_DrivePath))
                End If
            Catch ex As Exception
                AssertDebugNotify(ex, MELRADEX_Msg(SYNC_ERR_GEN_CANTREADJRNL), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
                InvalidateAllRootsOnVolume()
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    Public ReadOnly Property VolumeKey() As String
        Get
            Return m_Server.ServerId & "." & m_DrivePath
        End Get
    End Property

    ''' <summary>
    ''' Sends one read request for this volume's journal to the com service. It does nothing unless
    ''' a read is pending or ResetStopAtCurLocation is set. A reset re-queries the journal and moves
    ''' the stop point to the current end. If the old stop point had been reached, reading resumes
    ''' from it. Example: old stop 0x5000 reached and current end 0x9000 give a read from 0x5000 to
    ''' 0x9000.
    ''' </summary>
    Public Sub ReadChangeJournal(Optional ByVal ResetStopAtCurLocation As Boolean = False, _
            Optional ByVal UseNextUSNtoRead As Boolean = False)
        If NeedJournalRead OrElse ResetStopAtCurLocation Then
            Dim PrevModule As Integer
            With cMELRADEX
                Try
                    PrevModule = .MELRADEX_RoutinePush(ModuleName & ".ReadChangeJournal", MELRADEX_ACTION_NO_ERROR)
                    If ResetStopAtCurLocation Then
                        m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, False)
                        If m_LastJrnlQuery.ExData Is Nothing = False Then
                            Throw m_LastJrnlQuery.ExData.CreateMELRADEXException(cMELRADEX)
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StopJournalUSN is being updated from 0x{0:x} to 0x{1:x}.", m_StopJournalUSN, _
                                        m_LastJrnlQuery.USNCurrentEnd), True)
                        ' The check needs a real earlier stop point. With the Long.MaxValue
                        ' sentinel, nothing is resumed, and the caller's UseNextUSNtoRead choice
                        ' stands.
                        If StopJrnlUSNReached AndAlso m_StopJournalUSN <> Long.MaxValue Then
                            ' Resume at the previous stopping point to get this new stopping point
                            NextUSNtoRead = m_StopJournalUSN
                            UseNextUSNtoRead = True
                        End If
                        m_StopJournalUSN = m_LastJrnlQuery.USNCurrentEnd
                        ' Writing the field directly avoids the property setter, whose completion
                        ' logic applies only to setting True.
                        m_StopJournalUSNReached = False
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NextUSNtoRead=0x{0:x}, StopJournalUSN=0x{1:x}", NextUSNtoRead, _
                                    m_StopJournalUSN), True)

                    Dim RequestData As New RequestMonitor
                    With RequestData
                        .Flags = RequestMonitor.RequestFlags.None
                        .JobDisplayId = ServiceSet.JobDisplayId
                        .JobId = ServiceSet.JobId
                        .RelationId = m_JrnlRoot.RelItem.Id
                        .RequestType = RequestMonitor.RequestTypes.ReadJournalChanges
                        .RootIndex = m_JrnlRoot.RootIndex
                        .RootPath = m_DrivePath
                        .Rules = Nothing
                        .StartJournalId = m_JournalId
                        ' Do not reset the USN if we are resuming scans after reset
                        .StartUSN = If(UseNextUSNtoRead, NextUSNtoRead, 0L)
                        .StopUSN = StopJournalUSN
                        ' Large relations switch to the file id table: more than 1,000,000 files
                        ' scanned now or in the last scan, or a last full scan over 10,800
                        ' seconds.
                        If cProgress.CurrentJobStatistics.FilesScanned > 1000000 _
                                OrElse m_JrnlRoot.RelItem.LastNumScanned > 1000000 _
                                OrElse m_JrnlRoot.RelItem.LastFullScanDuration > (3600 * 3) Then
                            ' Use the file list rather than table list on server
                            ' This is expected to save 25% of the memory overhead during a journal read
                            ' For large volumes, the savings becomes very substantial
                            .Flags = .Flags Or RequestMonitor.RequestFlags.UseFileIdTable
                        End If
                    End With
                    m_PreparingJournal = False

                    ' Two errors mean the requested start is no longer in the journal: the
                    ' journal-entry-deleted code, or any exception in the journal event category.
                    ' Both go to AttemptedToReadOldUSN, which requests a full scan, and they leave
                    ' NeedJournalRead True so a later call retries. Any other error is rethrown
                    ' into the catch below, which invalidates the volume's roots. Success clears
                    ' NeedJournalRead.
                    Dim Resp As ResponseToRequest = JrnlMonRequest(m_JrnlRoot.ComService, RequestData)
                    If Resp.ExData Is Nothing = False Then
                        Dim ex As MELRADEXException = Resp.ExData.CreateMELRADEXException(cMELRADEX)
                        If Math.Abs(ex.ErrNumber) = MSG_MELRADEX_JOURNAL_ENTRY_DELETED Then
                            AttemptedToReadOldUSN(If(UseNextUSNtoRead, NextUSNtoRead, 0L))
                            NeedJournalRead = True  ' A better journal read attempt is needed
                        ElseIf ex.EventCategory = ACAT_USNJRNL Then
                            AttemptedToReadOldUSN(If(UseNextUSNtoRead, NextUSNtoRead, 0L))
                            NeedJournalRead = True  ' A better journal read attempt is needed
                        Else
                            Throw ex
                        End If
                    Else
                        NeedJournalRead = False
                    End If
                Catch ex As Exception
                    AssertDebugNotify(ex, MELRADEX_Msg(SYNC_ERR_GEN_CANTINITIATEJRNL), m_JrnlRoot.ComService.DisplayName(False), _
                            m_JrnlRoot.Path, True, MsgBoxStyle.Exclamation)
                    InvalidateAllRootsOnVolume()
                Finally
                    ' Cleared even on failure, so completion reports are not discarded forever
                    ' after a failed read.
                    m_PreparingJournal = False
                    .MELRADEX_RoutinePop(PrevModule)
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Called when a read start USN has been purged from the journal. When a real USN was attempted
    ''' and the oldest entry is under 9 days old, the journal is grown to hold the whole gap. A full
    ''' scan on every relation follows in all cases. Failures mark the root for connection-loss
    ''' invalidation instead of propagating.
    ''' </summary>
    Private Sub AttemptedToReadOldUSN(ByVal AttemptedUSN As Long)
        ' The application attempted to read from a location which is no longer
        ' available in the journal.
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".AttemptedToReadOldUSN", MELRADEX_ACTION_NO_ERROR)
                Dim QueryJournal As ResponseQueryJournal = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, True)
                If QueryJournal.ExData Is Nothing = False Then
                    Throw QueryJournal.ExData.CreateMELRADEXException(cMELRADEX)
                End If
                If AttemptedUSN > 0 Then
                    ' Example: end 1,342,177,280 minus attempted 268,435,456 gives 1 GiB needed.
                    ' With a 512 MiB maximum, a 500 MiB journal and a 2-day age, 250 MiB of daily
                    ' growth is added before the size is rounded in ExpandJournal.
                    Dim SizeNeeded As Long = QueryJournal.USNCurrentEnd - AttemptedUSN
                    If QueryJournal.AgeOldest.TotalDays < 9 AndAlso SizeNeeded > QueryJournal.MaximumSize Then
                        If QueryJournal.AgeOldest.TotalDays > 0.25 Then
                            SizeNeeded += CLng(QueryJournal.JournalSize / QueryJournal.AgeOldest.TotalDays)
                        End If
                        ExpandJournal(SizeNeeded, QueryJournal)
                    End If
                End If

                ' Make sure the entire system is scanned by generating a full scan
                ' It is not a desirable condition.
                GenerateScanForAllJobsOnVolume(QueryJournal.USNCurrentEnd, RequestFlags.JrnlSizeExceeded)
            Catch ex As Exception
                cSyncCommon.DebugNotify(ex, String.Format(MELRADEX_Msg(SYNC_ERR_GEN_CANTREADJRNLNOMORE), _
                        m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
                m_JrnlRoot.InvalidateForConnectionLoss = True
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With

    End Sub


    ''' <summary>
    ''' Asks the com service to grow the journal to JrnlSizeNeeded. It does not wait for the change
    ''' to take effect. Errors in the response or in the request are logged as events and not
    ''' rethrown. Only failures in the surrounding setup reach the outer catch, which rethrows.
    ''' </summary>
    Private Sub ExpandJournal(ByVal JrnlSizeNeeded As Long, ByVal QueryJournal As ResponseQueryJournal)

        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".ExpandJournal", MELRADEX_ACTION_NO_ERROR)
                ' Adds 2 MiB and then truncates to a multiple of 2 MiB, so the result always lands
                ' on the next 2 MiB boundary above the input. For example, 312 MiB becomes 314
                ' MiB, and 311.5 MiB becomes 312 MiB.
                JrnlSizeNeeded = ((JrnlSizeNeeded + (2L * 1024 * 1024)) \ (2 * 1024 * 1024)) * (2L * 1024 * 1024)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal size is being increased from {0:n0} to {1:n0}, UnusedSize={2:n0}. ", _
                            QueryJournal.MaximumSize, JrnlSizeNeeded, QueryJournal.MaximumSize - QueryJournal.JournalSize), True)
                End If
                Try
                    Dim RequestData As New RequestMonitor
                    With RequestData
                        .Flags = RequestMonitor.RequestFlags.None
                        .JobDisplayId = ServiceSet.JobDisplayId
                        .JobId = ServiceSet.JobId
                        .RelationId = 0 ' Not related to a particular node.
                        .RequestType = RequestMonitor.RequestTypes.CreateChangeJournal
                        ' This request passes the root's PathNum and Path, while ReadChangeJournal
                        ' passes RootIndex and the drive path.
                        .RootIndex = m_JrnlRoot.PathNum
                        .RootPath = m_JrnlRoot.Path
                        .Rules = Nothing
                        .StartJournalId = m_JournalId
                        .StartUSN = 0L
                        .StopUSN = 0L
                        .MaxJournalSize = JrnlSizeNeeded
                        ' In this version, we do not wait for the response
                        ' If there are exceptions, they will be checked when the response is processed.
                        Dim Resp As ResponseToRequest = JrnlMonRequest(m_JrnlRoot.ComService, RequestData)
                        If Resp.ExData Is Nothing = False Then
                            Dim ex As MELRADEXException = Resp.ExData.CreateMELRADEXException(cMELRADEX)
                            ' A SyncError has already been attached.  We need to set the Eventtype to warning
                            ex.EventSeverity = ASTYP_ALRT
                            ex.EventCategory = ACAT_USNJRNLCREATE
                            ex.SetMessage(MELRADEX_Msg(SYNC_ERR_JRNL_ENLARGE_RESPONSE) & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            cSyncCommon.LogEvent(ex, m_JrnlRoot.ComServiceName, m_JrnlRoot.Path, False, 0, 0.0, m_JrnlRoot.RelItem.Id, _
                                    -1, m_JrnlRoot.PathNum, 0, String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path), _
                                    SEF_PREVFULLCKDELAY)
                        Else
                            ' No waiting or response expected right now.  It may not succeed at the time.
                            cMELRADEX.MELRADEX_ErrClear()
                            cSyncCommon.LogEvent(ASTYP_ALRT, ACAT_USNJRNL, String.Format(MELRADEX_Msg(SYNC_JRNL_SIZE_INCREASED), _
                                    cMELRADEX.MELRADEX_FormatByteCount(QueryJournal.MaximumSize, False), _
                                    cMELRADEX.MELRADEX_FormatByteCount(RequestData.MaxJournalSize, False)), _
                                    DteMM0, m_JrnlRoot.Path, False, m_JrnlRoot.ComServiceName, False, 0, 0.0, m_JrnlRoot.RelItem.Id, _
                                    False, True, -1, m_JrnlRoot.PathNum, 0, String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path), _
                                    SEF_PREVFULLCKDELAY)
                        End If
                    End With
                Catch ex As Exception
                    ' A failed request is attached as the last error and logged. It is not
                    ' rethrown, so the scan that the caller requests still goes ahead.
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, , ACAT_NONE, ex)
                    cSyncCommon.LogEvent(ASTYP_ERR, ACAT_USNJRNLCREATE, MELRADEX_Msg(SYNC_ERR_JRNL_ENLARGE_RESPONSE), _
                            DteMM0, m_JrnlRoot.Path, False, m_JrnlRoot.ComServiceName, False, 0, 0.0, m_JrnlRoot.RelItem.Id, False, True, -1, _
                            m_JrnlRoot.PathNum, 0, String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), m_JrnlRoot.Path), SEF_LASTERR)
                End Try
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Runs only when more than one relation shares the volume. It first drains every relation's
    ''' completed-USN list, then finds the highest StartUSN, even though the variable is named
    ''' LowestUSN. Each lagging relation is then raised to that value, as long as it has no queued
    ''' work older than it. Example: starts 0x2000 and 0x8000 raise the first to 0x8000 when it has
    ''' no older queued work.
    ''' </summary>
    Public Sub UpdateCheckpointsForIdle()
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".UpdateCheckpointsForIdle", MELRADEX_ACTION_NO_ERROR)
                SyncLock m_LockUSNStatusList
                    ' Exit Try inside the SyncLock releases the lock before the Finally block
                    ' runs.
                    If m_USNstatusList.Count <= 1 Then Exit Try
                    Dim LowestUSN As Long
                    For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                        Dim UStatus As USNStatus = KVP.Value
                        ProcessCompletedUSNs(UStatus.RelIdx)
                        If UStatus.StartUSN > LowestUSN Then LowestUSN = UStatus.StartUSN
                    Next

                    ' Now that the minimum complated checkpoint USN is determined, advance the start USN of any
                    ' relation not caught up entirely with all work on the volume.
                    For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                        With KVP.Value
                            If .StartUSN < LowestUSN AndAlso _
                                    cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, VolumeKey, LowestUSN) = False Then
                                .StartUSN = LowestUSN
                            End If
                        End With
                    Next
                End SyncLock
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Persists the relation's checkpoint as control values. It does nothing in test mode, once the
    ''' sync is stopping, when no record or no journal id exists, or when any root of the relation
    ''' is offline. Completed USNs are drained first, so the newest safe USN is the one written.
    ''' </summary>
    Public Sub CkptChangeJournal(ByVal RelIdx As Integer)
        If SyncRunMode <> SyncTestMode AndAlso cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.Stopping Then
            Dim PrevModule As Integer
            With cMELRADEX
                Try
                    PrevModule = .MELRADEX_RoutinePush(ModuleName & ".CkptChangeJournal", MELRADEX_ACTION_NO_ERROR)
                    Dim UStatus As USNStatus = Nothing
                    SyncLock m_LockUSNStatusList
                        If m_USNstatusList.TryGetValue(RelIdx, UStatus) = False Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find USNStatus for RelIdx={0}. ", RelIdx), True)
                            Exit Try
                        End If
                    End SyncLock
                    With UStatus
                        If .JournalId <= 0L Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because JournalId=0. ", RelIdx), True)
                            Exit Try
                        End If
                        ProcessCompletedUSNs(RelIdx)
                        If JobSet(RelIdx).Roots.Count <> JobSet(RelIdx).Roots.NumValidPaths Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because a root path is offline. ", RelIdx), True)
                            Exit Try
                        End If
                        Dim JobId As Integer = JobSet(RelIdx).Id
                        ' A changed journal id is written first, and CheckpointedUSN is reset to
                        ' 0. That reset makes the USN be written too, unless USNtoCheckpoint is
                        ' itself 0.
                        If .JournalId <> .CheckpointedJournalId Then
                            cSyncDBAccess.ControlValueSet("Jrnl." & JobId.ToString & "." & VolumeKey, .JournalId)
                            .CheckpointedJournalId = .JournalId
                            .CheckpointedUSN = 0L
                        End If
                        ' The USN is not written in the debug tool, file compare, test or database
                        ' upgrade prep run modes. Its event time is raised to DteMM0 when it is
                        ' earlier.
                        If .USNtoCheckpoint <> .CheckpointedUSN AndAlso _
                                SyncRunMode <> SyncDebugToolTestMode _
                                AndAlso SyncRunMode <> SyncFileCompTestMode _
                                AndAlso SyncRunMode <> SyncTestMode AndAlso _
                                SyncRunMode <> DBUpgradePrepRunMode Then
                            If .USNEventTime < DteMM0 Then .USNEventTime = DteMM0
                            cSyncDBAccess.ControlValueSet("USN." & JobId.ToString & "." & VolumeKey, .USNtoCheckpoint, pDte:=.USNEventTime)
                            .CheckpointedUSN = .USNtoCheckpoint
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Checkpointed JournalId=0x{0:x}, USN=0x{1:x}", .JournalId, .USNtoCheckpoint), True)
                        End If
                    End With
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    Throw
                Finally
                    .MELRADEX_RoutinePop(PrevModule)
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes the same control values as CkptChangeJournal, but skips its stopping, test-mode and
    ''' offline-root tests and does not drain CompletedUSNs. It also refuses a USNtoCheckpoint of 0,
    ''' and it writes USNEventTime without raising it to DteMM0.
    ''' </summary>
    Public Sub CheckpointFromPreviewComplete(ByVal RelIdx As Integer)
        ' Do a CkptChangeJournal ignoring some tests that would not allow the checkpoint
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".CheckpointFromPreviewComplete", MELRADEX_ACTION_NO_ERROR)
                Dim UStatus As USNStatus = Nothing
                SyncLock m_LockUSNStatusList
                    If m_USNstatusList.TryGetValue(RelIdx, UStatus) = False Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find USNStatus for RelIdx={0}. ", RelIdx), True)
                        Exit Try
                    End If
                End SyncLock
                With UStatus
                    If .USNtoCheckpoint = 0L Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No saved journal USN for RelIdx={0}. ", RelIdx), True)
                        Exit Try
                    End If
                    If .JournalId <= 0L Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping checkpoint for RelIdx={0} because JournalId=0. ", RelIdx), True)
                        Exit Try
                    End If
                    Dim JobId As Integer = JobSet(RelIdx).Id
                    If .JournalId <> .CheckpointedJournalId Then
                        cSyncDBAccess.ControlValueSet("Jrnl." & JobId.ToString & "." & VolumeKey, .JournalId)
                        .CheckpointedJournalId = .JournalId
                        .CheckpointedUSN = 0L
                    End If
                    If .USNtoCheckpoint <> .CheckpointedUSN Then
                        cSyncDBAccess.ControlValueSet("USN." & JobId.ToString & "." & VolumeKey, .USNtoCheckpoint, pDte:=.USNEventTime)
                        .CheckpointedUSN = .USNtoCheckpoint
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Checkpointed JournalId=0x{0:x}, USN=0x{1:x}", .JournalId, .USNtoCheckpoint), True)
                    End If
                End With
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    ' The Attached() function returns True if the attach successfully completes
    ' or False,if either canRecover = True or False and the attach is unable
    ' to complete or verify the attach.
    Private m_DrvInfo As MELRADEXVolumeInfoData
    ''' <summary>
    ''' True only after Attach succeeds. Validate raises while it is False.
    ''' </summary>
    Private Initialized As Boolean
    Private m_Server As MELRADEXServerItem
    Public AllowBackupRead As Boolean
    Public AllowBackupWrite As Boolean
    Private m_IsFTP As Boolean
    ''' <summary>
    ''' Set for NFS and NetWare servers. Refresh then uses default values instead of querying the
    ''' volume.
    ''' </summary>
    Private m_SkipVolumeInfo As Boolean
    Public HasVolumeInfo As Boolean
    Private m_DrivePath As String
    ''' <summary>
    ''' Binds this object to the volume of clsRootPath. It builds the drive path and module name,
    ''' copies the server details and credentials, and loads the volume attributes through Refresh.
    ''' FTP roots succeed at once with fixed "INET"/"FTP" values. On failure the volume data is
    ''' replaced with an empty record that still holds the path and credentials. The error is raised
    ''' unless CanRecover is True.
    ''' </summary>
    Public Function Attach(ByRef clsRootPath As RootPathItem, Optional ByRef CanRecover As Boolean = False) As Boolean
        ' If the initialization fails and CanRecover is true, no error is raised.
        ' Otherwise, an error will be raised.
        Dim PrevModule As Integer
        Dim Result As Boolean = False
        With cMELRADEX
            Try
                ' Cleared first so the properties reject reads during attach. The Finally block
                ' sets it to the final result.
                Initialized = False
                m_JrnlRoot = clsRootPath
                m_DrvInfo = New MELRADEXVolumeInfoData
                ' The drive or share is upper-cased, and a trailing backslash is requested. The
                ' result also forms part of VolumeKey, which keys the saved journal control
                ' values.
                m_DrivePath = .MELRADEX_BackslashAtEnd(clsRootPath.RootPathInfo.DriveOrShare(False).ToUpperInvariant, "\")
                m_DrvInfo.Path = m_DrivePath

                ' These variables are not filled during Refresh unless it succeeds
                m_IsFTP = clsRootPath.RootPathInfo.IsURL
                m_Server = clsRootPath.Server
                m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
                m_DrvInfo.ServerName = m_Server.ServerName

                m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
                m_DrvInfo.AgentReg2 = clsRootPath.PathPassword

                ModuleName = "SPIVolumeInfo{"
                ' The com service name is added only when it differs from the server name. For
                ' example, server SRV1 and drive C:\ on its own service give "SPIVolumeInfo{SRV1
                ' C:\}".
                If clsRootPath.ComService IsNot Nothing AndAlso clsRootPath.ComService.ComServerNameUpper <> m_Server.ServerName.ToUpperInvariant Then
                    ModuleName &= "[" & clsRootPath.ComService.DisplayName(False) & "]"
                End If
                ModuleName &= m_Server.ServerName & " " & m_DrivePath & "}"

                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".Attach", MELRADEX_ACTION_NO_ERROR)

                If clsRootPath.IsFtp Then
                    m_DrvInfo.VolumeName = "INET"
                    m_DrvInfo.FileSystemType = "FTP"
                    Result = True
                    HasVolumeInfo = True
                    ' Exit Try still runs the Finally block, which sets Initialized from Result,
                    ' here True.
                    Exit Try
                End If

                If m_Server.IsNFSServer Then
                    m_SkipVolumeInfo = True
                End If

                If m_Server.IsNetwareNet Then
                    ' Not supported.
                    m_SkipVolumeInfo = True
                End If

                ' Must be set before Refresh, because Refresh and the properties it reads call
                ' Validate.
                Initialized = True

                ' Refresh logs its own failures and does not rethrow them, so a failed volume
                ' query still leaves Attach returning True with fallback values.
                Refresh(clsRootPath.Validated, clsRootPath)

                .MELRADEX_ErrClear()

                Result = True
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            Finally
                Initialized = Result
                If Result = False Then
                    Dim dvi As New ZendaTec.MELRADEXVolumeInfoData
                    m_DrvInfo = dvi
                    m_DrvInfo.Path = m_DrivePath
                    m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
                    m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
                    If m_Server Is Nothing = False Then
                        m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
                        m_DrvInfo.ServerName = m_Server.ServerName
                    End If
                    If CanRecover = False Then
                        cMELRADEX.MELRADEX_ApiRaise(.MELRADEXErr_Number, MELRADEX_Msg(SYNC_ERR_GEN_INVALIDPATH, clsRootPath.RootPathInfo.DriveOrShare(False)))
                    End If
                End If
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
        Return Result
    End Function

    ''' <summary>
    ''' Every property below except DriveType calls Validate first, so reading it before a
    ''' successful Attach raises error 1010.
    ''' </summary>
    Public ReadOnly Property VolumeName() As String
        Get
            Validate()
            Return m_DrvInfo.VolumeName
        End Get
    End Property
    Public ReadOnly Property DriveType() As DriveTypes
        Get
            Return m_DrvInfo.DriveType
        End Get
    End Property
    Public ReadOnly Property FileSystemType() As String
        Get
            Validate()
            Return m_DrvInfo.FileSystemType
        End Get
    End Property
    Public ReadOnly Property SerialNumber() As Integer
        Get
            Validate()
            Return m_DrvInfo.SerialNumber
        End Get
    End Property
    Public ReadOnly Property MaxNameLength() As Short
        Get
            Validate()
            Return CShort(m_DrvInfo.MaxNameLength)
        End Get
    End Property
    Public ReadOnly Property CasePreserved() As Boolean
        Get
            Validate()
            ' Each flag property masks one VolumeFlags bit from the volume's flag word. It is True
            ' when that bit is set.
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_CASE_PRESERVED_NAMES) <> 0)
        End Get
    End Property
    Public ReadOnly Property CaseSensitive() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_CASE_SENSITIVE_SEARCH) <> 0)
        End Get
    End Property
    Public ReadOnly Property UnicodeOnDisk() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_UNICODE_ON_DISK) <> 0)
        End Get
    End Property
    Public ReadOnly Property PersistentACLs() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_PERSISTENT_ACLS) <> 0)
        End Get
    End Property
    Public ReadOnly Property Compression() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_FILE_COMPRESSION) <> 0)
        End Get
    End Property
    Public ReadOnly Property IsCompressed() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_VOLUME_IS_COMPRESSED) <> 0)
        End Get
    End Property
    Public ReadOnly Property Streams() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_NAMED_STREAMS) <> 0)
        End Get
    End Property
    Public ReadOnly Property Encryption() As Boolean
        Get
            Validate()
            Return ((m_DrvInfo.Flags And VolumeFlags.FILE_SUPPORTS_ENCRYPTION) <> 0)
        End Get
    End Property
    Public ReadOnly Property DrivePath() As String
        Get
            Validate()
            Return m_DrivePath
        End Get
    End Property
    ''' <summary>
    ''' Returns Long.MaxValue whenever the volume could not be queried or reported 0 free bytes, so
    ''' space checks do not block in those cases.
    ''' </summary>
    Public ReadOnly Property SpaceAvail() As Decimal
        Get
            Validate()
            Return m_DrvInfo.FreeBytesAvailable
        End Get
    End Property

    ''' <summary>
    ''' Reloads the volume attributes and sets the backup and privilege needs. FTP, unvalidated or
    ''' skipped volumes get defaults: unlimited free space, a 260-character name limit and no backup
    ''' access. Otherwise the com service is queried. An access-denied or sharing-violation error is
    ''' accepted with assumed NTFS values, and other errors are raised. Every failure ends in the
    ''' catch, which logs an alert and applies the same defaults.
    ''' </summary>
    Public Sub Refresh(ByVal PathValidated As Boolean, ByVal clsRootPath As RootPathItem)
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".Refresh", MELRADEX_ACTION_NO_ERROR)
                Validate()

                ' Will get the volume information except for paths which were not validated
                ' in order to ensure responsiveness of SyncFiles64
                If m_IsFTP OrElse PathValidated = False OrElse m_SkipVolumeInfo Then
                    Dim dvi As New MELRADEXVolumeInfoData
                    m_DrvInfo = dvi
                    m_DrvInfo.Path = m_DrivePath
                    m_DrvInfo.FreeBytesAvailable = Long.MaxValue
                    m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue
                    m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
                    m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
                    m_DrvInfo.MaxNameLength = 260
                    AllowBackupRead = False
                    AllowBackupWrite = False
                    ' Only FTP or skipped volumes count as having volume info here. An unvalidated
                    ' path leaves HasVolumeInfo False, so the privilege block below is skipped.
                    HasVolumeInfo = m_IsFTP Or m_SkipVolumeInfo
                Else
                    ' Get the file system information but only for this drive
                    Dim UseEx As MELRADEXException = Nothing
                    m_DrvInfo = m_JrnlRoot.ComService.GetVolumeInfo(m_DrvInfo, clsRootPath.AgentServer.AgentReg1S, clsRootPath.AgentServer.AgentReg2S, UseEx)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(m_DrvInfo.ToString, True, True)
                    If UseEx Is Nothing = False Then
                        Throw UseEx
                    End If
                    ' A reported 0 free bytes is treated as unknown and replaced with
                    ' Long.MaxValue.
                    If m_DrvInfo.FreeBytesAvailable = 0 Then
                        m_DrvInfo.FreeBytesAvailable = Long.MaxValue
                        m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue
                    End If
                    If m_DrvInfo.ErrorCode = APIErrors.ERROR_SUCCESS Then
                        HasVolumeInfo = True
                    Else
                        HasVolumeInfo = False
                        ' An access-denied or sharing-violation error still counts as volume info.
                        ' The file system is assumed to be NTFS with named streams, which turns on
                        ' backup read and write below.
                        If m_DrvInfo.ErrorCode = APIErrors.ERROR_ACCESS_DENIED _
                                OrElse m_DrvInfo.ErrorCode = APIErrors.ERROR_SHARING_VIOLATION Then
                            HasVolumeInfo = True
                            ' Will raise an error later if access is really denied
                            ' Try again later, it is possible the local drive is exclusively locked.
                            cSyncCommon.LogEvent(ASTYP_DTL, ACAT_NONE, _
                                    MELRADEX_Msg(SYNC_WRN_CANTGETVOLINFO) & MELRADEX_Msg(SYNC_WRN_TRYAGAINLATER), DteMM0, m_DrivePath, _
                                    True, m_JrnlRoot.ComService.DisplayName(False), False, 0, 0.0, m_JrnlRoot.RelItem.Id, _
                                    False, True, -1, m_JrnlRoot.PathNum, 0)
                            m_DrvInfo.FileSystemType = "NTFS"
                            m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
                        Else
                            ' Any other API error is attached and raised. The catch then logs it
                            ' and applies the fallback values.
                            .MELRADEX_ErrAttach(0, "", True, False, m_DrvInfo.ErrorCode)
                            .MELRADEX_ErrRaise()
                        End If
                    End If
                    ' On Windows NT 4.0, an NTFS or ReFS volume with neither case flag set is
                    ' still given the named-streams flag.
                    If m_Server.IsWinNT AndAlso m_Server.VersionMajor = 4 AndAlso m_Server.VersionMinor = 0 Then
                        ' Windows NT 4.0 does not support volume persistent ACLs.  State errors where needed and don't test them here.
                        If FileSystemType = "NTFS" OrElse FileSystemType = "ReFS" Then
                            If (m_DrvInfo.Flags And (VolumeFlags.FILE_CASE_SENSITIVE_SEARCH Or VolumeFlags.FILE_CASE_PRESERVED_NAMES)) = 0 Then
                                m_DrvInfo.Flags = m_DrvInfo.Flags Or VolumeFlags.FILE_NAMED_STREAMS
                            End If
                        End If
                    End If
                    ' Backup read and write are allowed exactly when the volume supports named
                    ' streams.
                    AllowBackupRead = Streams
                    AllowBackupWrite = Streams
                End If

                If HasVolumeInfo Then
                    ' Privileges are rebuilt from Default_Required each time, so flags from an
                    ' earlier volume do not carry over. Persistent ACLs and streams each add their
                    ' privilege.
                    m_Server.PrivilegesNeeded = TokenPrivileges.Default_Required
                    If PersistentACLs Then
                        m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or TokenPrivileges.PersistentSecurity_Anyone
                    End If
                    If Streams Then
                        m_Server.PrivilegesNeeded = m_Server.PrivilegesNeeded Or TokenPrivileges.Streams_Anyone
                    End If
                End If
            Catch ex As Exception
                cSyncCommon.LogEvent(ASTYP_ALRT, ACAT_UNABLETOLOCKDOWN, MELRADEX_Msg(SYNC_ERR_CANTCONFIGLOCKDOWN) & vbCrLf & _
                        MELRADEXException.MELRADEX_ExceptionMessage(ex), DteMM0, m_DrivePath, True, m_JrnlRoot.ComService.DisplayName(False), False, _
                        0, 0.0, m_JrnlRoot.RelItem.Id, False, True, -1, m_JrnlRoot.PathNum, 0, String.Format("{0}{1}", m_JrnlRoot.ComService.DisplayName(True), _
                        m_DrivePath), SEF_PREVFULLCKDELAY)

                ' The fallback values match those of the unvalidated path. HasVolumeInfo keeps
                ' whatever value it had when the failure occurred.
                If m_DrvInfo Is Nothing Then m_DrvInfo = New ZendaTec.MELRADEXVolumeInfoData
                m_DrvInfo.Path = m_DrivePath
                m_DrvInfo.FreeBytesAvailable = Long.MaxValue
                m_DrvInfo.TotalNumberOfFreeBytes = Long.MaxValue
                m_DrvInfo.MaxNameLength = 260
                m_DrvInfo.AgentReg1 = clsRootPath.PathUserId
                m_DrvInfo.AgentReg2 = clsRootPath.PathPassword
                If m_Server Is Nothing = False Then
                    m_DrvInfo.RequiredPrivileges = m_Server.PrivilegesNeeded
                    m_DrvInfo.ServerName = m_Server.ServerName
                End If
                AllowBackupRead = False
                AllowBackupWrite = False
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    Private Sub Validate()
        If Not Initialized Then
            ' Raises VB error 1010 with the not-initialized message. Code reading volume
            ' properties before Attach, or after a failed Attach, fails here.
            Microsoft.VisualBasic.Err.Raise(1010, ModuleName & ".Validate", MELRADEX_Msg(SYNC_ERR_VOLNOTINITIALIZED), Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Drops the root and server references.
    ''' </summary>
    Private Sub Destructor()
        m_JrnlRoot = Nothing
        m_Server = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True, the call is only logged. Otherwise the Destructor runs inside a
    ''' routine push and pop. Exceptions are attached and reported, not rethrown.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim ModuleNo As Integer
        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & ".Finalize called", True)
            Else
                ModuleNo = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", MELRADEX_ACTION_NO_ERROR)
                Destructor()
                cMELRADEX.MELRADEX_RoutinePop(ModuleNo)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reports that the work for CompletedUSN is finished for one relation, or for all of them when
    ''' RelIdx is 0. A USN at or above the relation's checkpoint is checkpointed at once if no older
    ''' work is queued. Otherwise it is kept in CompletedUSNs, where duplicates are ignored. Calls
    ''' are ignored in test mode, while stopping, or for Long.MaxValue.
    ''' </summary>
    Friend Sub USNProcessingComplete(ByVal RelIdx As Integer, ByVal CompletedUSN As Long, ByVal CompletedUSNDate As Date)
        ' The largest completedUSN will always be saved as the startusn which is use
        ' to start scanning from the change journal when SyncFiles L64 is started again.
        If SyncRunMode <> SyncTestMode _
                AndAlso cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.Stopping _
                AndAlso CompletedUSN <> Long.MaxValue Then
            Dim PrevModule As Integer
            With cMELRADEX
                Try
                    PrevModule = .MELRADEX_RoutinePush(ModuleName & ".USNProcessingComplete", MELRADEX_ACTION_NO_ERROR)
                    SyncLock m_LockUSNStatusList
                        ' Completions that arrive before the startup read has begun are discarded,
                        ' along with every list that was waiting. Their USNs are not yet bounded
                        ' by a known stop point.
                        If m_PreparingJournal Then
                            ' While the journal scan is starting, the StopUSN is not set yet to the 
                            ' value of the last entry read on startup.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Discarding checkpoint request because journal appears to be restarting. USN=0x{0:x}", CompletedUSN), True)
                            For Each UStatus In m_USNstatusList.Values
                                UStatus.CompletedUSNs.Clear()
                            Next
                            Exit Try
                        End If
                        For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                            With KVP.Value
                                If RelIdx = 0 OrElse .RelIdx = RelIdx Then
                                    ' A USN below the current checkpoint is ignored, so the
                                    ' checkpoint never moves backwards.
                                    If CompletedUSN >= .USNtoCheckpoint Then
                                        ' Example: CompletedUSN 0x6000 while work at 0x5000 is
                                        ' still queued is held in CompletedUSNs. Once that work is
                                        ' gone, ProcessCompletedUSNs can advance the checkpoint to
                                        ' it.
                                        If cQueueMgr.JrnlWorkHasOlderUSN(KVP.Key, VolumeKey, CompletedUSN) Then
                                            ' Save the checkpoint USN for now.  Add to the list of completed USNs for later checkpointing.
                                            If .CompletedUSNs.ContainsKey(CompletedUSN) = False Then
                                                .CompletedUSNs.Add(CompletedUSN, CompletedUSNDate)
                                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RelIdx={0}, USN=0x{1:x} saved for DELAYED checkpointing on {2}, Volume={3}. ", _
                                                            KVP.Key, CompletedUSN, Server.ServerName, DrivePath), True)
                                                End If
                                            End If
                                        Else
                                            ' There is no knowledge of an older USN so we can checkpoint up to this entry's USN now.
                                            .USNtoCheckpoint = CompletedUSN
                                            .USNEventTime = CompletedUSNDate
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RelIdx={0}, USN=0x{1:x} saved for checkpointing on {2}, Volume={3}. ", _
                                                        KVP.Key, CompletedUSN, Server.ServerName, DrivePath), True)
                                            End If
                                            ' No queued work exists that has an older USN, so do complete this checkpoint.
                                            ProcessCompletedUSNs(KVP.Key)
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End SyncLock
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    Throw
                Finally
                    .MELRADEX_RoutinePop(PrevModule)
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Walks each matching relation's waiting list from the lowest USN up. It stops at the first
    ''' entry that still has older queued work. Entries above the checkpoint advance it and are
    ''' removed, and entries at or below it are simply removed. Example: list {0x100, 0x200} with
    ''' checkpoint 0x150 and no older work removes 0x100 and raises the checkpoint to 0x200.
    ''' </summary>
    Private Sub ProcessCompletedUSNs(ByVal RelIdx As Integer)

        ' The CompletedUSNs have be inserted into the collection in increasing order.
        ' The list for each relation is tested to see if any remaining queued work has an older USN.
        ' If not, then the completed USN is saved for checkpointing later.

        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".ProcessCompletedUSNs", 0)
                SyncLock m_LockUSNStatusList
                    For Each KVP As KeyValuePair(Of Integer, USNStatus) In m_USNstatusList
                        With KVP.Value
                            If RelIdx = 0 OrElse .RelIdx = RelIdx Then
                                Do While .CompletedUSNs.Count > 0
                                    Dim KVP2 As KeyValuePair(Of Long, Date) = .CompletedUSNs.First
                                    If cQueueMgr.JrnlWorkHasOlderUSN(.RelIdx, VolumeKey, KVP2.Key) Then
                                        ' Other work exists with an older USN on this volume.
                                        ' Break out of .CompletedUSNs loop to the next USNStatus object of the KVP loop.
                                        Exit Do
                                    ElseIf KVP2.Key > .USNtoCheckpoint Then
                                        ' After verifying this entry is completed and there is no older unprocessed work,
                                        ' we save the highest CompletedUSN as it was already removed from the queue
                                        .USNtoCheckpoint = KVP2.Key
                                        .USNEventTime = KVP2.Value
                                        .CompletedUSNs.RemoveAt(0)
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("USN=0x{0:x} saved for checkpointing on {1}, Volume={2}, USNDate={3}. ", _
                                                    .USNtoCheckpoint, Server.ServerName, DrivePath, .USNEventTime.ToString), True)
                                        End If
                                    Else
                                        .CompletedUSNs.RemoveAt(0)
                                    End If
                                Loop
                            End If
                        End With
                    Next
                End SyncLock
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Removes every relation record and resets the journal id to 0. PrepChangeJournal must run
    ''' again for each relation before journal reads or checkpoints can be made.
    ''' </summary>
    Public Sub DropRelationsFromVolume()
        ' Must be called after the NodeItem for each relation is dropped
        ' io the NodeItem.NumRelations properly reflects the change.
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".DropRelationsFromVolume", MELRADEX_ACTION_NO_ERROR)
                SyncLock m_LockUSNStatusList
                    m_USNstatusList.Clear()
                    m_JournalId = 0L
                End SyncLock
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' After a full scan, sets the relation's checkpoint and start USN to the current journal end
    ''' and clears the stop point. It then restarts journal reading. The control values are not
    ''' written here. Failures mark the root for connection-loss invalidation.
    ''' </summary>
    Public Sub SaveUSNForFullScan(ByVal RelIdx As Integer)

        ' The scanning has been completed at this point.
        ' Any more file changes have to be detected.
        ' Therefore, the current end of journal is checkpointed, and any changes after that 
        ' will be logged to the change journal and will processed in the next synclive run or service start.
        ' Any changes that were not detected during the scan process will be detected now.
        ' CkptChangeJournal must be called after this if it is needed.
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".SaveUSNForFullScan", MELRADEX_ACTION_NO_ERROR)
                Dim UStatus As USNStatus = Nothing
                SyncLock m_LockUSNStatusList
                    If m_USNstatusList.TryGetValue(RelIdx, UStatus) = False Then
                        Exit Try
                    End If
                End SyncLock
                With UStatus
                    m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, False)
                    If m_LastJrnlQuery.ExData Is Nothing = False Then
                        Throw m_LastJrnlQuery.ExData.CreateMELRADEXException(cMELRADEX)
                    End If
                    ' The following USN represents the journal position when the scan started
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updating checkpoint USN from 0x{0:x} to 0x{1:x}. ", .USNtoCheckpoint, m_LastJrnlQuery.USNCurrentEnd), True)
                    .USNtoCheckpoint = m_LastJrnlQuery.USNCurrentEnd
                    .StartUSN = .USNtoCheckpoint
                    m_StopJournalUSN = Long.MaxValue
                    ' Setting the property to False only stores the flag. The completion logic
                    ' runs only on True.
                    StopJrnlUSNReached = False
                    ' StartChangeJournal reads from the smallest StartUSN over all relations on
                    ' the volume, so other relations' backlogs are still read.
                    StartChangeJournal()
                End With
            Catch ex As Exception
                cSyncCommon.DebugNotify(ex, String.Format(MELRADEX_Msg(SYNC_ERR_GEN_CANTREADJRNLNOMORE), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
                m_JrnlRoot.InvalidateForConnectionLoss = True
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Fixes the stop point at the current journal end, once, while the sentinel is still set and
    ''' the object type is not 2. RelIdx is only used to check that the relation has a record. The
    ''' record itself is not used.
    ''' </summary>
    Public Sub SetStopJournalUSN(ByVal RelIdx As Integer)
        If SyncObjType <> 2 AndAlso m_StopJournalUSN = Long.MaxValue Then
            Dim PrevModule As Integer
            With cMELRADEX
                Try
                    PrevModule = .MELRADEX_RoutinePush(ModuleName & ".SetStopJournalUSN", MELRADEX_ACTION_NO_ERROR)
                    Dim UStatus As USNStatus = Nothing
                    SyncLock m_LockUSNStatusList
                        If m_USNstatusList.TryGetValue(RelIdx, UStatus) = False Then
                            Exit Try
                        End If
                    End SyncLock
                    m_LastJrnlQuery = JrnlQueryJournal(m_JrnlRoot.ComService, m_DrivePath, False)
                    If m_LastJrnlQuery.ExData Is Nothing = False Then
                        Throw m_LastJrnlQuery.ExData.CreateMELRADEXException(cMELRADEX)
                    End If
                    ' This reflects the end of the change journal
                    m_StopJournalUSN = m_LastJrnlQuery.USNCurrentEnd
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StopJournalUSN set to 0x{0:x}", m_StopJournalUSN), True)
                Catch ex As Exception
                    cSyncCommon.DebugNotify(ex, String.Format(MELRADEX_Msg(SYNC_ERR_GEN_CANTREADJRNLNOMORE), m_JrnlRoot.ComService.DisplayName(False), m_JrnlRoot.Path), MsgBoxStyle.Critical)
                    m_JrnlRoot.InvalidateForConnectionLoss = True
                Finally
                    .MELRADEX_RoutinePop(PrevModule)
                End Try
            End With
        End If
    End Sub


    ''' <summary>
    ''' Tells a caller whether a journal entry still needs work for a relation. It returns True when
    ''' the relation has no record, when the journal id differs, or when the USN is at or above the
    ''' checkpoint. Example: with checkpoint 0x4000 in the same journal, 0x3FF8 returns False and
    ''' 0x4000 returns True.
    ''' </summary>
    Public Function CanProcessUSN(ByVal RelIdx As Integer, ByVal JournalId As Long, ByVal USN As Long) As Boolean
        ' See if the USN has already been completed.
        Dim Result As Boolean
        Dim UStatus As USNStatus = Nothing
        SyncLock m_LockUSNStatusList
            If m_USNstatusList.TryGetValue(RelIdx, UStatus) Then
                Result = False
                With UStatus
                    If JournalId <> .JournalId _
                            OrElse USN >= .USNtoCheckpoint Then
                        Result = True
                    End If
                End With
            Else
                Result = True
            End If
        End SyncLock
        Return Result
    End Function


    ''' <summary>
    ''' Moves every relation on the volume to m_JournalId and to the given journal end, then asks
    ''' the watcher for a full scan of each relation with ScanReason. Callers set m_JournalId first
    ''' when the journal changed, because its current value is copied as it stands.
    ''' </summary>
    Private Sub GenerateScanForAllJobsOnVolume(ByVal USNCurrentEnd As Long, ByVal ScanReason As RequestFlags)
        Dim PrevModule As Integer
        With cMELRADEX
            Try
                PrevModule = .MELRADEX_RoutinePush(ModuleName & ".GenerateScanForAllJobsOnVolume", MELRADEX_ACTION_NO_ERROR)
                SyncLock m_LockUSNStatusList
                    For Each UStatus In m_USNstatusList.Values
                        UStatus.JournalId = m_JournalId
                        UStatus.StartUSN = USNCurrentEnd
                        cSyncWatch.GenerateNeededFullScan(JobSet(UStatus.RelIdx), ScanReason)
                    Next
                End SyncLock
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                .MELRADEX_RoutinePop(PrevModule)
            End Try
        End With

    End Sub

End Class
