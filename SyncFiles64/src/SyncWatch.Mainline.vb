' Drives one sync session from start to close and decides when a job needs a full rescan. Mainline
' wires queue-manager callbacks first, then runs each job in JobSet. For a profile, it queues any
' needed full scans before processing. Otherwise a loop runs every job, saves history and clears
' per-job tables. In Preview mode, a second pass is started from the stored preview once the
' service reports it ready. GenerateNeededFullScan works on shared tables under the LockTables
' mutex: it picks a scan reason, starts a root scan and purges the job's queued rows in memory and
' in the database.
Imports System.Threading
Imports System.Transactions
Imports System.Data.SqlClient
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec.FileObj
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.CommandRequest.CommandTypes
Imports ProgressControl
Imports ZendaTec.JobRequest.OptionsFlags
Imports ZendaTec.FileCopy
Imports SyncCommonLib.SyncCommon
Imports SyncCommonLib.SyncCommon.SyncRunModes
Imports SyncLicenseLib.SyncLicense
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports QuaroTo.MELRADEXServer
Imports System.Xml.Serialization
Imports QuaroTo
Imports System.IO.IsolatedStorage
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.ServiceModel
Imports ZendaTec
Imports MELRADEXServiceProgressLib
Imports System.Data.SqlTypes
Imports <xmlns:ns="SyncProfile.xsd">
Imports System.Data.DataRow
Imports DorleTra
Imports System.ServiceProcess
Imports MELRADEXDBLib4
Imports System.Data.OleDb
Imports SyncQMgrLib

Partial Friend Class SyncWatch
    Implements IDisposable

    Public Sub Mainline()
        Dim iRoutineLvl As Integer
        Try  'Has to be for all code after
            ' The level returned here is handed back to MELRADEX_RoutinePop in the final Finally,
            ' so the push and pop stay paired even when an exception cancels the run.
            iRoutineLvl = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.Mainline")
            cSyncCommon.SyncStatus = SyncStsTypes.None
            ' These delegates are set before any job runs, so the queue manager can call back into
            ' this class for lock release and pending-scan checks.
            cQueueMgr.ptrReleaseFileLock = AddressOf ReleaseFileLock
            cQueueMgr.ptrAnyScanPending = AddressOf NodeItem.AnyScanPending
            cProgress.CheckIfStatusTimerIsNeeded()

            'Loop thru the jobs generating the rootfolder scans and monitors ( and relations if no cdp with monitors )

            If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.Profile Then
                ' JobSet is indexed from 1 to Count and may hold empty slots, which are skipped.
                For sJob = 1 To JobSet.Count
                    If JobSet(sJob) IsNot Nothing Then
                        GenerateNeededFullScan(JobSet(sJob))
                    End If
                Next
                ProcessRelationOrMonitor()
            Else
                While True
                    For sJob = 1 To JobSet.Count
                        Dim bCheckDoMonFound As Boolean
                        Dim bMonRelFound As Boolean
                        Dim bLicensed As Boolean
                        Dim RelItem As JobItem
                        If IsJobCanceling(SyncStsTypes.AbortingRttf) Then Exit For
                        Try
                            ' A failed lookup is tolerated only for JobforType runs, where that
                            ' job is simply skipped. For any other type the rethrow reaches the
                            ' outer Catch, which cancels the run with AbortingRttf.
                            RelItem = JobSet(sJob, -1)
                        Catch ex As Exception
                            If SyncObjType <> MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.JobforType Then
                                Throw
                            End If
                            'On the Move or on an error I can't find the item
                            Continue For
                        End Try
                        If SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.Preview Then
                            If RelItem IsNot Nothing Then
                                ' Old preview records for this job are removed before it runs
                                ' again, so stale preview rows do not mix with this pass.
                                JobSet.DeleteOldPreviewRecords(RelItem.Id)
                            End If
                        End If
                        ' Leaves the job loop when an operator cancel is active and the status has
                        ' already reached AbortingRttf or beyond.
                        If IsJobCanceling(SyncStsTypes.CanceledByOperator) AndAlso cSyncCommon.SyncStatus >= SyncStsTypes.AbortingRttf Then Exit For
                        SaveHistoryTables(False)
                        If RelItem IsNot Nothing AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.CanceledByOperator Then
                            bCheckDoMonFound = False
                            bMonRelFound = False
                            bLicensed = True
                            ' A job qualifies for the license check below only if at least one of
                            ' its roots is on the local server, compared by reference.
                            For jRoot = 1 To RelItem.Roots.Count
                                If RelItem.Roots(jRoot).Server Is ServerSet.LocalServer Then
                                    bCheckDoMonFound = True
                                End If
                            Next
                            If bCheckDoMonFound AndAlso cMELRADEX.ProductCategory <> DorleTra.MELRADEXCommon.ProductCategories.CloudP _
                                    AndAlso (bMonRelFound OrElse SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.Profile) Then
                                With ServerSet.LocalServer
                                    ' A workstation draws from the workstation count and anything
                                    ' else from the server count. The SyncSlot bit in LicensedUse
                                    ' marks the slot as taken, so it is counted once per server.
                                    ' For example, with Workstations = 2 and UsedWrksta already 2,
                                    ' the increment gives 3 > 2: the event is logged and the job
                                    ' is not processed.
                                    If CBool(.Flags And QuaroTo.MELRADEXServerItem.ProductFlags.WorkStation) Then
                                        If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SyncSlot) = 0 Then
                                            With cSyncLicense.cMELRADEXLicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.Sync)
                                                .UsedWrksta += 1
                                                If .UsedWrksta > .Workstations Then
                                                    'Only licensed for x sessions and we already used that number
                                                    cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.STRC, DorleTra.MELRADEXCommon.EventCategory.License, MELRADEX_Msg(4806),
                                                                   #1/1/1900#, "", False,
                                                                   ServerSet.LocalServer.ComService.DisplayName(False),
                                                                   False, 0L, 0D, -1, False, True, -1, -1, 0, "",
                                                                   MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.Licensing)
                                                    bLicensed = False
                                                Else
                                                    ServerSet.LocalServer.LicensedUse = ServerSet.LocalServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SyncSlot 'Set License Flag
                                                End If
                                            End With
                                        End If
                                    Else 'No station flag set so use a server license
                                        If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SyncSlot) = 0 Then
                                            With cSyncLicense.cMELRADEXLicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.Sync)
                                                .UsedServers += 1
                                                If .UsedServers > .Servers Then
                                                    'Only licensed for x sessions and we already used that number
                                                    cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.STRC, DorleTra.MELRADEXCommon.EventCategory.License, String.Format(MELRADEX_Msg(4807), SyncObjTypeName),
                                                                   #1/1/1900#, "", False,
                                                                   ServerSet.LocalServer.ServerName,
                                                                   False, 0L, 0D, -1, False, True, -1, -1, 0, "",
                                                                   MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.Licensing)
                                                    bLicensed = False
                                                Else
                                                    ServerSet.LocalServer.LicensedUse = ServerSet.LocalServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SyncSlot 'Set License Flag
                                                End If
                                            End With
                                        End If
                                    End If
                                End With
                            End If
                            If bLicensed Then
                                If IsJobCanceling(SyncStsTypes.AbortingRttf) Then Exit For
                                ' CurJobItem is set here because ProcessRelationOrMonitor works on
                                ' the current job rather than taking a parameter.
                                CurJobItem = RelItem

                                ProcessRelationOrMonitor()
                            End If
                        End If

                        ' An operator cancel combined with AbortingRttf ends the whole run, not
                        ' just this job.
                        If IsJobCanceling(SyncStsTypes.CanceledByOperator) AndAlso cSyncCommon.SyncStatus = SyncStsTypes.AbortingRttf Then
                            Exit While
                        End If
                        ' A plain operator cancel only skips the current job. Resetting the status
                        ' to None lets the next job in the loop run.
                        If cSyncCommon.SyncStatus = SyncStsTypes.CanceledByOperator Then cSyncCommon.SyncStatus = SyncStsTypes.None
                    Next

                    'Init for a store record of the counters:
                    With cProgress.CurrentJobStatistics
                        ' Counts every file and folder change as one item. For example, 3 files
                        ' added, 2 deleted and 1 folder added give PreviewJobFiles = 6.
                        PreviewJobFiles = .FilesAdded + .FilesDeleted + .FilesAltered + .FilesReplaced + .FoldersAdded + .FoldersAltered + .FoldersDeleted
                        PreviewJobBytes = .BytesCopied
                        PreviewJobScanFiles = .FilesScanned + .FoldersScanned
                    End With

                    SaveHistoryTables(False)
                    cProgress.SendStatus()

                    For rGlblRel = 1 To JobSet.Count
                        If JobSet(rGlblRel) Is Nothing Then Continue For
                        ' Constraints are turned off while the action and history tables are
                        ' cleared, so the clear cannot trip relation checks. The saved setting is
                        ' then restored.
                        Dim SavedEnforceConstraints As Boolean = cSyncDBAccess.Tables.EnforceConstraints
                        cSyncDBAccess.Tables.EnforceConstraints = False
                        cSyncDBAccess.Tables.FileActions.Clear()
                        cSyncDBAccess.Tables.FileHistory.Clear()
                        cSyncDBAccess.Tables.EnforceConstraints = SavedEnforceConstraints
                    Next

                    ' Statuses below AbortingRttf are reset, so a lesser state from the pass does
                    ' not stop the preview follow-up below.
                    If cSyncCommon.SyncStatus < SyncStsTypes.AbortingRttf Then cSyncCommon.SyncStatus = SyncStsTypes.None
                    If SyncRunMode <> SyncCommonLib.SyncCommon.SyncRunModes.Preview OrElse IsJobCanceling(SyncStsTypes.AbortingRttf) Then
                        Exit While
                    End If
                    SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.OverlayRun

                    ' Pending preview rows are written to the database before the in-memory table
                    ' is cleared, so the service can build the preview from stored data.
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Preview)
                    cSyncDBAccess.Tables.Preview.Clear()

                    cSyncCommon.LogEvent()

                    'Start up the run from history:
                    Dim oRequest As New ZendaTec.CommandRequest

                    oRequest.CommandType = ZendaTec.CommandRequest.CommandTypes.CreatePreview
                    ' New Guid throws if the database GUID text is not a valid GUID. The outer
                    ' Catch then cancels the run.
                    oRequest.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                    oRequest.JobId = g_PreviewJobId
                    oRequest.RelationId = GetNewTokenID()
                    ServiceSet.LocalServiceItem.StatusSendCommand(oRequest)

                    ' A non-null ExData means the command failed. It is logged with a message
                    ' prefix and the run is aborted instead of waiting for a preview that will not
                    ' come.
                    If oRequest.ExData IsNot Nothing Then
                        Dim oExd As DorleTra.MELRADEXException
                        oExd = oRequest.ExData.CreateMELRADEXException(cMELRADEX)
                        oExd.AddMessagePrefix(MELRADEX_Msg(4768))
                        cSyncCommon.LogEvent(oExd)
                        CancelJob(SyncStsTypes.AbortingRttf)
                        Exit While
                    End If
                    If IsJobCanceling(SyncStsTypes.AbortingRttf) Then Exit While

                    cProgress.StartInitTask(MELRADEX_Msg(4726), True)

                    ' The 5-second timer pings the preview while the loop below waits.
                    cProgress.TimerPreview = New MELRADEXTimer(5000, MELRADEXTimer.TimerTypes.SyncProgressTimer)
                    cProgress.TimerPreview.EventType = Progress.EnumTimers.PingPreview
                    cProgress.TimerPreview.StartTimer()

                    Do
                        Dim bDone As Boolean

                        ' The event is reset before WaitingForPreview is checked. A signal that
                        ' arrives after the check then still wakes the WaitOne, and the 10-second
                        ' timeout forces a recheck even without a signal.
                        m_WorkIsReadyEvent.Reset()

                        If IsJobCanceling(SyncStsTypes.CanceledByOperator) Then Exit Do
                        bDone = Not cProgress.WaitingForPreview
                        If bDone Then Exit Do
                        m_WorkIsReadyEvent.WaitOne(10000)
                    Loop

                    cProgress.TimerPreview.StopTimer()
                    If IsJobCanceling(SyncStsTypes.CanceledByOperator) Then Exit While

                    ' If the preview cannot be used, the run is aborted. The status check that
                    ' follows then leaves the loop.
                    If SyncUsingPreview() = False Then
                        cSyncWatch.CancelJob(SyncStsTypes.AbortingRttf)
                    End If

                    If cSyncCommon.SyncStatus <> SyncStsTypes.None Then Exit While
                    cMELRADEX.cMELRADEXLog.InsertMsg("Clearing counters and starting run from preview", True, True)
                    ' Counters are zeroed so that the run from the preview reports only its own
                    ' statistics.
                    cProgress.ResetJobCounters()
                End While
            End If
        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
            ' Any unhandled failure is reported and marks the run AbortingRttf. That status makes
            ' the exit code below stay 4.
            cSyncWatch.CancelJob(SyncStsTypes.AbortingRttf)
        End Try
        Try
            ' The exit code starts at 4 and becomes 0 only when the status is not AbortingRttf,
            ' which also records CloseComplete.
            System.Environment.ExitCode = 4
            If cSyncCommon.SyncStatus <> SyncStsTypes.AbortingRttf Then
                cSyncCommon.SyncStatus = SyncStsTypes.CloseComplete
                System.Environment.ExitCode = 0
            End If

            SyncCloseJob()
        Catch ex As Exception
            cMELRADEX.MELRADEX_DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            ' This cleanup runs even if SyncCloseJob fails. Once cMELRADEX is disposed and set to
            ' Nothing, nothing after Mainline can use it.
            cMELRADEX.MELRADEX_RoutinePop(iRoutineLvl)
            cMELRADEX.cMELRADEXLog.InsertMsg(cMELRADEX.MELRADEX_MemoryReport(), True, True)

            cMELRADEX.cMELRADEXLog.LogStop()
            cMELRADEX.Dispose()
            cMELRADEX = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This generates one Full Scan command or reuses a currently pending full scan
    ''' </summary>
    ''' <param name="RelItem"></param>
    ''' <remarks>We should only have one full scan pending</remarks>
    Friend Sub GenerateNeededFullScan(ByVal RelItem As JobItem, _
                    Optional ByVal ScanReason As ZendaTec.FileTaskRequest.RequestFlags = 0)

        Dim iRoutineLvl As Integer
        Try  'Has to be for all code after
            iRoutineLvl = cMELRADEX.MELRADEX_RoutinePush("SyncWatch.GenerateNeededFullScan ScanReason=" & ScanReason.ToString)
            ' LockTables is held for the whole method, including the queue purge, and released in
            ' the Finally. Callers must not already rely on these tables being unlocked.
            cSyncCommon.LockTables.WaitOne()
            ' A caller that passes a nonzero ScanReason skips this derivation and forces a scan
            ' with that reason.
            If ScanReason = 0 Then
                Dim bIsMon As Boolean
                With RelItem
                    For ixRoot = 1 To .Roots.Count
                        With .Roots.Item(ixRoot)
                            ' A root counts as monitored when its MonitorDir is off but either it
                            ' was originally monitored, or it is a non-archive root on a UNC path.
                            If .MonitorDir = False AndAlso (.OriginalMonitorDir OrElse _
                        (.IsArchiveRoot = False AndAlso .RootPathInfo.IsUNC = True)) Then
                                bIsMon = True
                                Exit For
                            End If
                        End With
                    Next
                    ' The first matching test wins. For example, with no such root, change journal
                    ' on and FirstUse true, ScanReason becomes &H90000. If no test matches, it
                    ' stays 0.
                    If bIsMon OrElse .UseChangeJournal = False Then
                        ScanReason = &H20000
                    ElseIf .FirstUse Then
                        ScanReason = &H90000
                    ElseIf (.Flags And RelationFlags.DisableChangeJournal) Then
                        ScanReason = &HA0000
                    ElseIf .Rules.MustScanRelation Then
                        ScanReason = &H70000
                    ElseIf .UserScanRequested Then
                        ScanReason = &H80000
                    End If
                End With
            End If

            ' Only a root's PathFirstUse is left to force a scan. The first root with it set gives
            ' &HA0000.
            If ScanReason = 0 Then
                For ixRoot = 1 To RelItem.Roots.Count
                    With RelItem.Roots.Item(ixRoot)
                        If .PathFirstUse Then
                            ScanReason = &HA0000
                            Exit For
                        End If
                    End With
                Next
            End If

            ' Any nonzero ScanReason converts to True. Zero means no scan is needed, and the
            ' method returns without touching the queue.
            If ScanReason Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Generating scan for ScanReason={0}", ScanReason.ToString), True, True)
                RelItem.RootNode.ScanRootFolder(ScanReason)
                Dim iRow As SyncDBLib.DBTables.QueueRow
                ' Iterating over a ToList copy lets rows be deleted without changing the
                ' collection being walked.
                For Each iRow In cSyncDBAccess.Tables.Queue.ToList
                    ' Rows already marked Deleted are skipped, because reading a field of a
                    ' deleted DataRow throws.
                    If iRow.RowState <> DataRowState.Deleted AndAlso iRow.RelationId = RelItem.Id Then
                        iRow.Delete()
                    End If
                    iRow = Nothing
                Next
                ' The adapter update sends the in-memory deletions to the database. The direct
                ' DELETE then removes any Queue rows for this relation that the table did not
                ' hold.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                If cAdoNet.IsSqlServer Then
                    ' SQL Server takes "Delete Queue where ...", while the other provider uses the
                    ' "Delete * from" form. Both filter on the numeric RelationId.
                    cAdoNet.ExecuteCmd(String.Format("Delete Queue where RelationId={0}", RelItem.Id))
                Else
                    cAdoNet.ExecuteCmd(String.Format("Delete * from Queue where RelationId={0}", RelItem.Id))
                End If
                Return
            End If
            Return
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ' The exception is rethrown after it is annotated. The Finally still pops the routine
            ' level and releases the mutex.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iRoutineLvl)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub
End Class
