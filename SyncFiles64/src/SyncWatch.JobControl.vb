' Manages the job lifecycle of the sync watcher: it schedules retry alarms for roots that are not
' yet monitored, invalidates roots flagged for recheck, and builds change-journal work items with
' one action path per root. It also works out when a file of a given size may next run under
' size-filtered time intervals, finishes a relation run, and cancels a job or everything. Most
' routines push a routine id onto the message manager and pop it in Finally, attaching any
' exception before rethrowing it. Completion holds cSyncCommon.LockTables for its whole run, and
' cancellation does its full work only on the main thread.
#Region "Using directives"
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading

Imports MELRADEXDBLib4
Imports SyncCommonLib
Imports ZendaTec
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums

#End Region

Partial Friend Class SyncWatch
	Implements IDisposable
#Region "DeviceMonitoring"
	''' <summary>
	''' Scans every relation's roots. At the first root that is neither valid nor monitored, it
	''' makes sure the monitor-retry alarm fires no later than PathRetryWait seconds from now. The
	''' alarm is only ever pulled earlier: a stored alarm already at or before RetryTime is left
	''' alone. Exceptions are reported and not rethrown.
	''' </summary>
	Private Sub RequestRetryOfNonMonitoredPaths()
		Try
			Dim RetryTime As Date = Date.UtcNow.AddSeconds(PathRetryWait)
			For IdxRel As Integer = 1 To JobSet.Count
				' JobSet is 1-based and may hold Nothing for a slot, so empty slots are skipped.
				If JobSet(IdxRel, False) IsNot Nothing Then
					For IdxRoot As Integer = 1 To JobSet(IdxRel, False).Roots.Count
						With JobSet(IdxRel, False).Roots(IdxRoot)
							If Not .IsValid AndAlso Not .MonitorDir Then
								'We need a new not invalid flag
								'Previously we checked if path is invalid.  But invalid set to false in ValidatePath
								'So this should set form invalid paths that haven't been validated to trigger a recheck for not invalid before creating work
								If m_AlarmTimes(SyncWatch.EnumTimerAlarms.AlarmMonitorRetry) > RetryTime Then
									AddAlarm(RetryTime, EnumTimerAlarms.AlarmMonitorRetry)
								End If
								' Exit For leaves only the root loop, so the remaining relations
								' are still checked.
								Exit For
							End If
						End With
					Next IdxRoot
				End If
			Next IdxRel
		Catch ex As Exception
			AssertDebugNotify(ex)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Calls the overridable Dispose with False, which has no body here, then suppresses
	''' finalization.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(False)
		GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
	End Sub

	''' <summary>
	''' Does work only when the first timer slot is filled. It stops monitoring, stops and disposes
	''' each timer, then cancels the queue manager's job. Errors are attached and rethrown.
	''' </summary>
	Public Sub TerminateSyncWatch()
		Dim RoutineId As Integer
		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.TerminateSyncWatch", -2)
			If m_Timers(1) IsNot Nothing Then
				StopMonitoring()
				Dim Tmr As MELRADEXTimer
				For Each Tmr In m_Timers
					If Tmr IsNot Nothing Then
						Tmr.StopTimer()
						Tmr.Dispose()
						Tmr = Nothing
					End If
				Next
				cQueueMgr.CancelJob(False, True)
			End If
		Catch ex As Exception
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
			Throw
		Finally
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Sub

	''' <summary>
	''' For each relation, invalidates every root whose InvalidateRequested flag is set. Exceptions
	''' are not caught here.
	''' </summary>
	Friend Sub CheckAllRelationsForInvalidPaths()
		For IdxRel As Integer = 1 To JobSet.Count
			If JobSet(IdxRel, False) IsNot Nothing Then
				With JobSet(IdxRel, False)
					For IdxRoot As Integer = 1 To .Roots.Count
						If .Roots(IdxRoot).InvalidateRequested Then
							.InvalidatePath(IdxRoot, True)
						End If
					Next IdxRoot
				End With
			End If
		Next IdxRel
	End Sub

	''' <summary>
	''' Builds a FileTaskRequest for one journal event in two parts: request fields from Job and the
	''' arguments, then one ActionPath per root. IdxRoot is the 1-based root that raised the event;
	''' values of zero or below are treated as root 1. TriggerPathIdx stores it 0-based.
	''' </summary>
	Friend Function CreateJrnlWorkItem(ByVal Job As JobItem, ByVal IdxRoot As Integer, ByVal Subfolder As String, ByVal FileName As String, ByVal IsFolder As Boolean, ByVal WhenToProcess As Date, ByVal EventTime As Date, ByVal MonReason As MELRADEXEnums.USN_ReasonCodes, Optional ByVal RetryReason As MELRADEXCommon.EventCategory = 0, Optional ByVal FRN As ZendaTec.FRN = Nothing, Optional ByVal USN As Long = 0, Optional ByVal QID As Guid = Nothing, Optional ByVal FileLockHeld As Boolean = False, Optional ByVal RuleNumber As Integer = 0, Optional ByVal ScanReasonFlags As FileTaskRequest.RequestFlags = FileTaskRequest.RequestFlags.None) As FileTaskRequest
		Dim RoutineId As Integer
		Dim WorkItem As FileTaskRequest
		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.CreateJrnlWorkItem", -2)
			If IdxRoot <= 0 Then
				IdxRoot = 1
			End If
			If Job Is Nothing Then
				Throw New ApplicationException("Missing Job reference")
			End If
			If Job.Roots Is Nothing Then
				Throw New ApplicationException("Missing Job.Roots reference")
			End If
			WorkItem = New FileTaskRequest(Job.Roots.Count)
			With WorkItem
				.AgentCompressLevel = Job.CompressLevel
				.BlocksTransmitted = 0
				.BytesCopied = 0
				.BytesTransmitted = 0
				' MonReason is a bit mask and can carry several reasons at once. The first test
				' that matches wins, in the order rename-new, rename-old, create, delete, and
				' anything else is Changed. For example, create plus delete maps to Created.
				If (MonReason And USN_ReasonCodes.USN_REASON_RENAME_NEW_NAME) <> 0 Then
					.ChangeEvent = MonitorChangeEvents.RenameNew
				ElseIf (MonReason And USN_ReasonCodes.USN_REASON_RENAME_OLD_NAME) <> 0 Then
					.ChangeEvent = MonitorChangeEvents.RenameOld
				ElseIf (MonReason And USN_ReasonCodes.USN_REASON_FILE_CREATE) <> 0 Then
					.ChangeEvent = MonitorChangeEvents.Created
				ElseIf (MonReason And USN_ReasonCodes.USN_REASON_FILE_DELETE) <> 0 Then
					.ChangeEvent = MonitorChangeEvents.Deleted
				Else
					.ChangeEvent = MonitorChangeEvents.Changed
				End If
				.ex = Nothing
				.EventTime = EventTime
				.FileAction = FileTaskRequest.ActionRequests.ProcessJrnlEvent
				.FileActnFlags = FileTaskRequest.FileActionsFlags.None
				.FileRetriesAllowed = Job.RetryFileCount
				.FileRetriesAttempted = 0
				.FileRetryDelay = CInt(Job.RetryFileWait)
				.Flags = FileTaskRequest.RequestFlags.None
				' Only the ScanReasonMask bits of ScanReasonFlags are kept; any other bits passed
				' in are dropped.
				.Flags = .Flags Or (ScanReasonFlags And FileTaskRequest.RequestFlags.ScanReasonMask)
				If FileLockHeld Then
					.Flags = .Flags Or FileTaskRequest.RequestFlags.FileLockHeld
				End If
				.HasFtpActionPath = False
				.IdxRel = Job.RelIndex
				.IsFolder = IsFolder
				.JrnlItemNumber = 0
				.JrnlStartTime = #1/1/1900#
				.MaxDataBlocksize = 0
				.MaxNetLoad = 0
				.MonReason = MonReason
				' Combines the relation index with the upper-cased subfolder. Relation 3 with
				' subfolder "docs\a" gives "3|DOCS\A". Subfolder must not be Nothing, or
				' ToUpperInvariant throws.
				.NodeItemId = Job.RelIndex.ToString() & "|" & Subfolder.ToUpperInvariant()
				.OpenRetriesAllowed = 0
				.OpenRetriesAttempted = 0
				.OpenRetryDelay = 0
				' Monitor objects get unlimited open retries with no delay; every other object
				' type gets zero.
				If SyncObjType = SyncObjectTypes.SyncMonitor Then
					.OpenRetriesAllowed = Integer.MaxValue
					.OpenRetryDelay = 0
				End If
				.PeakBandwidth = 0
				.PrimaryFileName = FileName
				.QID = QID
				.RetryReason = RetryReason
				.RuleNum = RuleNumber
				.SourcePathIdx = -1
				.Subfolder = Subfolder
				.TaskFinishTime = #1/1/1900#
				.TaskQueueTime = Date.UtcNow
				.TaskStartTime = #1/1/1900#
				.ThreadPriority = ThreadPriority.Normal
				.TransmissionTime = 0
				.TriggerPathIdx = IdxRoot - 1
				.WhenToProcess = WhenToProcess
			End With
			' Roots are 1-based and ActionPaths are 0-based. Root IdxPath fills
			' ActionPaths(IdxPath - 1), while RootIndex keeps the 1-based number.
			For IdxPath As Integer = 1 To Job.Roots.Count
				Dim PathIdx As Integer = IdxPath - 1
				With WorkItem.ActionPaths(PathIdx)
					.ActionResult = ActionPath.ActionResults.None
					.AgentTimeDiff = New TimeSpan(0)
					If Job.Roots(IdxPath).ComService IsNot Nothing Then
						.ComServiceAccessName = Job.Roots(IdxPath).ComServiceName
						.ComServerName = Job.Roots(IdxPath).ComService.ComServerName
						.AgentTimeDiff = Job.Roots(IdxPath).ComService.ServerTimeDiff
					End If
					.ArchiveVersion = 0
					.ArchiveVersionPrior = 0
					.CopyStats = Nothing
					.BytesDeleted = 0
					.FileHistFlags = ActionPath.FileHistoryFlags.None
					.FileName = FileName
					.FRN = New ZendaTec.FRN With {.FRN1 = 0, .FRN2 = 0}
					.FtpProperties = Job.Roots(IdxPath).FTPInfo
					.IdxPath = PathIdx
					.IsFTP = Job.Roots(IdxPath).IsFtp
					.IsSourcePath = False
					.NewFileName = ""
					.ResultEx = Nothing
					.RootIndex = IdxPath
					.RootPath = Job.Roots(IdxPath).Path
					If Job.Roots(IdxPath).Server Is Nothing Then
						.ServerName = ""
					Else
						.ServerName = Job.Roots(IdxPath).Server.ServerName
					End If
					.SuperOpenParams = Nothing
					.USN = 0
					.USNDate = #1/1/1900#
					.VolumeKey = Job.Roots(IdxPath).Volume.VolumeKey.ToUpperInvariant()
					' Only the triggering root receives the event's USN and FRN, with EventTime as
					' USNDate. Other roots keep USN 0, a zero FRN and the 1900 date.
					If IdxPath = IdxRoot Then
						.USN = USN
						.USNDate = EventTime
						.FRN = FRN
					End If
					.Flags = ActionPath.ActionPathFlags.None
					.OpenFlags = MELRADEXFileRequest.MELRADEX_File_Request_Flags.None
					If Job.Roots(IdxPath).UseChangeJournal Then
						.Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal
					End If
					' The NtfsVolume flag is set only for roots without a server or on a
					' non-Netware server, and only when the volume reports exactly "NTFS" or
					' "ReFS".
					If Job.Roots(IdxPath).Server Is Nothing OrElse Not Job.Roots(IdxPath).Server.IsNetwareNet Then
						If Job.Roots(IdxPath).Volume.FileSystemType = "NTFS" OrElse Job.Roots(IdxPath).Volume.FileSystemType = "ReFS" Then
							.Flags = .Flags Or ActionPath.ActionPathFlags.NtfsVolume
						End If
					End If
				End With
			Next IdxPath
		Catch ex As Exception
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
			Throw
		Finally
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
		Return WorkItem
	End Function

	''' <summary>
	''' Returns the UTC time at which a file of FileSize may next be processed, starting from the
	''' current local time. When the test time lies outside every interval, it jumps to the next
	''' interval start. Inside an interval whose size filter admits the file, that time is returned;
	''' otherwise it jumps to the interval's end. A FilterFileSize of zero or more is a minimum
	''' size. A negative one admits only files strictly smaller than its absolute value, so -1000
	''' admits 999 but not 1000.
	''' </summary>
	Public Function NextIntervalForSizeFilter(ByVal FileSize As Long) As Date
		Dim RoutineId As Integer
		Dim IdxNextInterval As Integer
		Dim NextIntervalDate As Date
		Dim IdxFound As Integer = -1
		Dim TestDate As Date = Now
		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.NextIntervalForSizeFilter", -2)
			Dim FirstInterval As Integer = -1
			Do
				Dim IdxInterval As Integer = FindMonitorInterval(TestDate, IdxNextInterval, NextIntervalDate)
				If IdxInterval = 0 Then
					TestDate = NextIntervalDate
				Else
					' The first interval entered is remembered. Reaching it again means a full
					' cycle passed with no match, and the loop stops with IdxFound 0.
					If FirstInterval < 0 Then
						FirstInterval = IdxInterval
					ElseIf IdxInterval = FirstInterval Then
						IdxFound = 0
						Exit Do
					End If
					With m_Intervals(IdxInterval)
						If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
							MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TestDate={0}, IdxInterval={1}, FileSize={2:n0}, FilterFileSize={3:n0}, StartTime={4:n0}, EndTime={5:n0}", TestDate, IdxInterval, FileSize, .FilterFileSize, .StartTime, .EndTime), True, True)
						End If
						If .FilterFileSize >= 0 Then
							If FileSize >= .FilterFileSize Then
								IdxFound = IdxInterval
								Exit Do
							End If
						ElseIf FileSize < .FilterFileSize * -1 Then
							IdxFound = IdxInterval
							Exit Do
						End If
						' EndTime is seconds after midnight on the test day. If that moment is
						' before the test time, it moves to the next day. For example, a test time
						' of 23:00 with EndTime 7200 gives 02:00 the next day.
						Dim NextTestDate As Date = TestDate.Date.AddSeconds(.EndTime)
						If NextTestDate < TestDate Then
							NextTestDate = NextTestDate.AddDays(1)
						End If
						If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
							MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping IdxInterval={0} for TestDate={1}. Next TestDate={2}", IdxInterval, TestDate, NextTestDate), True, True)
						End If
						TestDate = NextTestDate
					End With
				End If
			Loop
		Catch ex As Exception
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
			Throw
		Finally
			' IdxFound is 0 after a cycle with no match, so the recurring start of the first
			' interval is returned. It stays -1 only when the loop was left by an exception, which
			' is then rethrown. The local TestDate is converted to UTC.
			If IdxFound >= 0 Then
				NextIntervalForSizeFilter = TestDate.ToUniversalTime()
			Else
				NextIntervalForSizeFilter = #1/1/1900#
			End If
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Function

	''' <summary>
	''' Returns the 1-based index of the first interval that contains TestDate, or 0 if none does.
	''' For each interval checked before a match, it finds the next start on an enabled weekday
	''' after TestDate and reports the earliest through the ByRef arguments, which default to
	''' 1/1/2099. Weekdays is indexed 1 for Sunday to 7 for Saturday, and a value of 1 means
	''' enabled.
	''' </summary>
	Private Function FindMonitorInterval(ByVal TestDate As Date, ByRef IdxNextInterval As Integer, ByRef NextIntervalDate As Date) As Integer
		Dim IdxFound As Integer
		Dim TestDay As Date = TestDate.Date
		Dim TestSeconds As Double = TestDate.TimeOfDay.TotalSeconds
		NextIntervalDate = #1/1/2099#
		For IdxInterval As Integer = 1 To UBound(m_Intervals, 1)
			If TestIfInInterval(IdxInterval, TestDate, TestSeconds) Then
				IdxFound = IdxInterval
				Exit For
			End If
			With m_Intervals(IdxInterval)
				Dim DayNum As Integer = Weekday(TestDay, FirstDayOfWeek.Sunday)
				Dim StartDate As Date = TestDay.AddSeconds(.StartTime)
				' A start at or before TestDate moves to the next day. With TestDate Monday 10:00
				' and StartTime 28800, the start becomes Tuesday 08:00; the loop below then
				' advances day by day to the next enabled weekday.
				If TestDate >= StartDate Then
					DayNum += 1
					If DayNum > 7 Then
						DayNum = 1
					End If
					StartDate = StartDate.AddDays(1)
				End If
				Do Until .Weekdays(DayNum) = 1
					DayNum += 1
					If DayNum > 7 Then
						DayNum = 1
					End If
					StartDate = StartDate.AddDays(1)
				Loop
				If StartDate < NextIntervalDate Then
					NextIntervalDate = StartDate
					IdxNextInterval = IdxInterval
				End If
			End With
		Next IdxInterval
		Return IdxFound
	End Function

	''' <summary>
	''' Finishes the current relation run in a fixed order. It drains completed tasks, saves history
	''' and queue items, and saves queued journal items. Then it waits for every task request,
	''' checkpoints the journals and logs items still queued for retry. Continuous mode returns at
	''' that point, leaving CurJobItem set. Other modes close the relation for non-monitor objects
	''' and clear the current job state. LockTables is released in Finally after a last
	''' WriteQueueTableItems.
	''' </summary>
	Private Sub ProcessRelationComplete()
		Dim RoutineId As Integer
		Dim RowsRead As Integer
		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.ProcessRelationComplete", -2)
			cSyncCommon.LockTables.WaitOne()
			If CurJobItem IsNot Nothing Then
				MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Completing Job Index={0}, ID={1}, Name={2}", CurJobItem.RelIndex, CurJobItem.Id, CurJobItem.Name), True, True)
			End If
			cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(4477), False, True)
			SyncFiles.ProcessCompletedFileTasks("")
			SaveHistoryTables(False, False, 0)
			WriteQueueTableItems()
			Try
				' WriteQueueCollectionLock guards the queued journal items. After saving, the next
				' journal work time is reset and the flushing flag cleared before the mutex is
				' released.
				WriteQueueCollectionLock.WaitOne()
				SaveQueuedJrnlItems()
				m_TimeForNextJrnlWork = #1/1/1900#
				m_FlushingChangeJournal = False
			Catch ex As Exception
				MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			Finally
				WriteQueueCollectionLock.ReleaseMutex()
			End Try
			IsJobCanceling(SyncCommon.SyncStsTypes.CancelJob)
			' When cancelling, delayed requests are released to the queue before the wait for all
			' task requests below.
			If cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.CancelJob Then
				cQueueMgr.QueueAllDelayedRequests()
			End If
			' Polls every 500 ms, draining completed tasks each time, until the queue manager
			' reports all task requests complete. There is no timeout.
			Do Until cQueueMgr.AllTaskRequestsComplete()
				SyncFiles.ProcessCompletedFileTasks("")
				MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(500, False)
			Loop
			SaveHistoryTables(True, True, 0)
			' A run-once job that was not cancelled deletes its Queue rows with QRunTime 1/1/2100.
			' Jet and other databases need different DELETE syntax.
			If SyncRunMode = SyncCommon.SyncRunModes.RunOnce AndAlso Not IsJobCanceling(SyncCommon.SyncStsTypes.CancelJob) Then
				If cAdoNet.IsJet Then
					cAdoNet.ExecuteCmd(String.Format("Delete * from Queue Where RelationId={0} and QRunTime={1}", CurJobItem.Id, cAdoNet.SQLDateTime(#1/1/2100#, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
				Else
					cAdoNet.ExecuteCmd(String.Format("Delete Queue Where RelationId={0} and QRunTime={1}", CurJobItem.Id, cAdoNet.SQLDateTime(#1/1/2100#, False)), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
				End If
			End If
			cQueueMgr.CancelJob(True, True)
			CheckpointChangeJournals(False)
			' For non-monitor objects, each Queue row due before tomorrow (UTC now plus one day)
			' for a root in range is logged as still awaiting retry. When m_UncachedDBQueueEntries
			' is set, the table is refilled from the database first. SQL Server uses named
			' parameters, and other databases use positional ones.
			If SyncObjType <> SyncObjectTypes.SyncMonitor Then
				Dim ReportDate As Date
				ReportDate = Date.UtcNow.AddDays(1)
				If m_UncachedDBQueueEntries Then
					Dim SQL As String
					If cAdoNet.IsSqlServer Then
						SQL = "Select * FROM Queue WHERE RelationId=@RelationId and QRunTime < @ReportDate "
					Else
						SQL = "Select * FROM Queue WHERE RelationId=? and QRunTime < ? "
					End If
					cAdoNet.FillDataTable(SQL, Nothing, CommandType.Text, 600, New Object() {CurJobItem.Id, ReportDate}, New String() {"@RelationId", "@ReportDate"}, True, cSyncDBAccess.Tables.Queue, RowsRead, Nothing, Nothing, False)
				End If
				For Each QRow As SyncDBLib.DBTables.QueueRow In cSyncDBAccess.Tables.Queue.Rows
					With QRow
						If .QRunTime < ReportDate AndAlso .RootIdx > 0 AndAlso .RootIdx <= CurJobItem.Roots.Count Then
							' Rescan entries and items under the temporary folder are not
							' reported.
							Select Case CType(.EventType, MELRADEXCommon.EventCategory)
								Case MELRADEXCommon.EventCategory.RescanRequest
									Continue For
								Case MELRADEXCommon.EventCategory.RescanFolder
									Continue For
								Case MELRADEXCommon.EventCategory.RescanRoot
									Continue For
							End Select
							Dim SubPath As String = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
							If SubPath.EndsWith(cQueueMgr.SureSyncTempFolder) Then
								Continue For
							End If
							Dim RetryDesc As String = cProgress.DescribeRetry(QRow)
							Dim Severity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Error
							Dim Category As MELRADEXCommon.EventCategory = CType(.EventType, MELRADEXCommon.EventCategory)
							' Skipped, excluded and filtered items are logged as Information,
							' locked or in-use items as Detail, and everything else as Error.
							Select Case Category
								Case MELRADEXCommon.EventCategory.FileSkipped, MELRADEXCommon.EventCategory.FileExcluded, MELRADEXCommon.EventCategory.FileFiltered
									Severity = MELRADEXCommon.EventSeverity.Information
								Case MELRADEXCommon.EventCategory.FileLocked, MELRADEXCommon.EventCategory.FileInUse
									Severity = MELRADEXCommon.EventSeverity.Detail
							End Select
							Dim Root As RootPathItem = CurJobItem.Roots(.RootIdx)
							MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
							cSyncCommon.LogEvent(Severity, Category, RetryDesc & MELRADEXMsgManager4.MELRADEX_Msg(6176), #1/1/1900#, Root.Path & SubPath, False, Root.ComServiceName, False, 0, 0, Root.RelItem.Id, False, True, -1, Root.PathNum, 0, Root(False) & SubPath, MFTEnums.AlertFilter_FilterTypes.None)
						End If
					End With
				Next
			End If
			cProgress.NeedRetryCounts = True
			cProgress.ComputeNumQueuedForRetry()
			' Setting this flag makes the next completion reload the Queue rows from the database
			' before reporting.
			m_UncachedDBQueueEntries = True
			If SyncRunMode = SyncCommon.SyncRunModes.Continuous Then
				Return
			End If
			If SyncObjType <> SyncObjectTypes.SyncMonitor Then
				' When the job has a migration rule, shares on that rule's source root are
				' deleted. If that fails, message 4373 is raised with the path, and CloseRelation
				' and the state reset below are skipped.
				If CurJobItem.Rules IsNot Nothing AndAlso CurJobItem.MigrateRuleIdx > 0 AndAlso Not MigratePro.DeleteShares(CurJobItem.Roots(CurJobItem.Rules(CurJobItem.MigrateRuleIdx).iSourceRoot).Server, CurJobItem.Roots(CurJobItem.Rules(CurJobItem.MigrateRuleIdx).iSourceRoot).ComService, CurJobItem.Roots(CurJobItem.Rules(CurJobItem.MigrateRuleIdx).iSourceRoot).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None)) Then
					Throw New Exception(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4373), CurJobItem.Roots(CurJobItem.Rules(CurJobItem.MigrateRuleIdx).iSourceRoot).PathFromRoot(True, True, False, False, 0, ArchInternalTypes.None)))
				End If
				JobSet.CloseRelation(CurJobItem.RelIndex)
			End If
			CurJobItem = Nothing
			cRuleSet = Nothing
			ActiveInterval = -1
			cQueueMgr.ClearEventFilter()
			' A monitor whose status is exactly CancelJob is escalated to a full CancelAll.
			If SyncObjType = SyncObjectTypes.SyncMonitor AndAlso cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob Then
				cSyncWatch.CancelJob(SyncCommon.SyncStsTypes.CancelAll)
			End If
		Catch ex As Exception
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
			Throw
		Finally
			WriteQueueTableItems()
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try
	End Sub

	''' <summary>
	''' Records CancelType as the sync status. Only the main thread logs, cancels the queue, saves
	''' history and signals work; any other thread returns after setting the status. The static
	''' LastCanceledId lasts across calls. It becomes 0 after a cancel stronger than CancelJob,
	''' otherwise it holds the cancelled job's Id, so a repeated CancelJob for the same job returns
	''' early.
	''' </summary>
	Public Sub CancelJob(Optional ByVal CancelType As SyncCommon.SyncStsTypes = SyncCommon.SyncStsTypes.CancelAll)
		Dim RoutineId As Integer
		Static LastCanceledId As Integer = -1
		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("SyncWatch.CancelJob " & CancelType.ToString(), -2)
			' LastCanceledId 0 records that a cancel stronger than CancelJob was already handled, so
			' repeats return here.
			If cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.CancelJob AndAlso LastCanceledId = 0 Then
				Return
			End If
			' The status is stored before the thread check, so a call from a worker thread still
			' records the request.
			cSyncCommon.SyncStatus = CancelType
			If MainThreadId <> Thread.CurrentThread.ManagedThreadId Then
				MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Cancel delayed until it can be processed by the Main Thread.", True, True)
				Return
			End If
			If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob AndAlso CurJobItem IsNot Nothing AndAlso CurJobItem.Id = LastCanceledId Then
				Return
			End If
			' When no canceller is recorded, it defaults to "System" on the local computer name.
			If Len(CanceledBy) = 0 Then
				CanceledBy = "System"
			End If
			If Len(CanceledFrom) = 0 Then
				CanceledFrom = MachineName.LocalMachine.ComputerName
			End If
			Dim Severity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Warning
			If SyncObjType <> SyncObjectTypes.SyncMonitor AndAlso JobSet.RelationAborted Then
				Severity = MELRADEXCommon.EventSeverity.Error
			End If
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
			If cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelAll Then
				cSyncCommon.LogEvent(Severity, MELRADEXCommon.EventCategory.SyncCanceled, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5674), SyncObjTypeName, CanceledBy, CanceledFrom), #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", MFTEnums.AlertFilter_FilterTypes.None)
			ElseIf CurJobItem IsNot Nothing Then
				cSyncCommon.LogEvent(Severity, MELRADEXCommon.EventCategory.JobCanceled, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4819), CurJobItem.Name, CanceledBy, CanceledFrom), #1/1/1900#, "", False, "", False, 0, 0, -1, False, True, -1, -1, 0, "", MFTEnums.AlertFilter_FilterTypes.None)
			End If
			If cQueueMgr IsNot Nothing Then
				' The first argument is True only for a job-level cancel.
				cQueueMgr.CancelJob(cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.CancelJob, True)
			End If
			SaveHistoryTables(False, True, 0)
			SignalWorkIsReady()
			' With no current job and status CancelJob, LastCanceledId is left unchanged.
			If cSyncCommon.SyncStatus > SyncCommon.SyncStsTypes.CancelJob Then
				LastCanceledId = 0
			ElseIf CurJobItem IsNot Nothing Then
				LastCanceledId = CurJobItem.Id
			End If
		Catch ex As Exception
			MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
			Throw
		Finally
			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Sub
End Class
