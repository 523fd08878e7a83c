Option Strict On
Imports System.ServiceProcess
Imports ValriRiaLib
Imports SyncCommonLib
Imports MELRADEXWPFLib
Imports MELRADEXLicenseLib4
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec
Imports MELRADEXDBLib4
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports QuaroTo
Imports MELRADEXComServiceSetLib
Imports MELRADEXMsgManager4
Imports SyncLicenseLib
Imports System.Threading
Imports SyncDBLib
Imports SyncUtilLib
Imports SyncObjSecurityLib
Imports System.Transactions

Partial Public Class Scheduler

#Region "SPIFileIOService.StatusService"
    ''' <summary>
    ''' Runs when the service set reports licenses. For a SyncLock or SyncEndpoint report it fills
    ''' SchedLicenses, the scheduler's answer, from the local license summary and from the machines
    ''' the service lists as active. New machines are admitted only while unused seats remain. The
    ''' whole body holds m_LockLicenses. RefreshLicenses, called below on this same thread, takes
    ''' that mutex again, and each WaitOne is matched by the ReleaseMutex in its own Finally.
    ''' </summary>
    Private Sub ServiceSet_StatusLicenseUpdate(ServiceLicenses As LicenseUpdate, SchedLicenses As LicenseUpdate) Handles ServiceSet.StatusLicenseUpdate
        Dim nRoutine As Integer
        Try
            m_LockLicenses.WaitOne()
            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ServiceSet_StatusLicenseUpdate", ProcIds.StatusComService)

            'Note: .WorkstationsAvailable is re-used to keep track of the number of "unused" licenses
            SchedLicenses.WorkstationsAvailable = 0

            ' Leaving here still runs the Finally, so the routine stack is popped and the mutex
            ' released. SchedLicenses then carries only the WorkstationsAvailable value zeroed
            ' above.
            If ServiceLicenses.ProductIntId <> ProductIds.SyncLock AndAlso
             ServiceLicenses.ProductIntId <> ProductIds.SyncEndpoint Then
                'Only SyncLock and SyncEndpoint product license updates are processed by the scheduler.
                Exit Sub
            End If

            ' The report is logged before anything changes, so the trace shows what the service
            ' sent even when a later step fails.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Concat("ServiceLicenses: ", ServiceLicenses.ToString()), True, True)
            End If

            ' A failure here is attached as an error and ends the handler before any license is
            ' refreshed or counted. The Finally still releases the mutex.
            Try
                MELRADEX_MsgToken(6801470203690309862L, True)
            Catch sqlex As Exception
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, sqlex, "")
                Exit Sub
            End Try

            'Note: This entire function is tenuous because of the relationships between 
            'ServiceLicense, ActiveMachines, UsedDevs and UsedWrksta
            'We MUST assume that the Service is NOT the primary License Server
            'Therefore, UsedDevs, UsedWrksta are slaves to ActiveMachines 

            RefreshLicenses()

            ' Both cases run the same steps, each against its own product summary and its own
            ' status dictionary, so a change made in one case has a matching place in the other.
            Select Case ServiceLicenses.ProductIntId
                Case ProductIds.SyncLock
                    Dim SchedSummary As MELRADEX_LicenseSummary = m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncLock)
                    SchedLicenses.Flags = Nothing
                    SchedLicenses.ProductIntId = ProductIds.SyncLock
                    SchedLicenses.ServersAvailable = 0
                    ' This is the count of seats still free. For example, Workstations 10 with
                    ' UsedWrksta 8 gives 2. The loop below spends one seat per newly seen machine,
                    ' so if three new machines are reported, the first two are admitted and
                    ' counted and the third is left out of m_SyncLockStatusMachines and of
                    ' Activations.
                    SchedLicenses.WorkstationsAvailable = SchedSummary.Workstations - SchedSummary.UsedWrksta
                    ' This guards against a summary that has no machine dictionary yet. The loop
                    ' below does not read it, but RefreshLicenses later adds machines to it.
                    If SchedSummary.ActiveMachines Is Nothing Then SchedSummary.ActiveMachines = New Dictionary(Of String, MELRADEX_ActiveMachine)

                    If ServiceLicenses.Activations IsNot Nothing Then
                        For Each MELRADEXMachine In ServiceLicenses.Activations
                            Dim MachineKey As String = MELRADEXMachine.ComputerName.ToUpperInvariant()
                            ' Machines are matched by upper-cased computer name, the same key
                            ' RefreshLicenses uses when it rebuilds this dictionary, so a name
                            ' reported in a different case is not counted twice. A machine already
                            ' known costs no seat. Once the free count reaches zero, further new
                            ' machines are skipped rather than raising an error.
                            If Not Me.m_SyncLockStatusMachines.ContainsKey(MachineKey) AndAlso SchedLicenses.WorkstationsAvailable > 0 Then
                                'This is a NoBlock (never use more than the licensed # of users) warning
                                'If we are a normal blocking service, then ScheduleLicense will refuse to start jobs beyond license limit
                                SchedLicenses.WorkstationsAvailable -= 1
                                ' The summary's used count goes up at once so the free seats stay
                                ' in step. m_NeedLicenseSave marks the change for RefreshLicenses,
                                ' which merges these machines into the summary and saves it.
                                SchedSummary.UsedWrksta += 1
                                m_NeedLicenseSave = True

                                Me.m_SyncLockStatusMachines.Add(MachineKey, MELRADEXMachine)
                            End If
                        Next
                    End If


                    'Assign to the Sched Lic 
                    SchedLicenses.Activations = New List(Of MELRADEX_ActiveMachine)(Me.m_SyncLockStatusMachines.Values)
                    ' Activations is rebuilt from the whole dictionary, so the reply lists every
                    ' machine the scheduler holds for SyncLock, not only those in this report.
                    SchedSummary = Nothing

                ' Same steps as the SyncLock case, against the SyncEndpoint summary and
                ' m_SyncEndpointStatusMachines.
                Case ProductIds.SyncEndpoint
                    Dim SchedSummary As MELRADEX_LicenseSummary = m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncEndpoint)
                    SchedLicenses.Flags = Nothing
                    SchedLicenses.ProductIntId = ProductIds.SyncEndpoint
                    SchedLicenses.ServersAvailable = 0
                    SchedLicenses.WorkstationsAvailable = SchedSummary.Workstations - SchedSummary.UsedWrksta
                    If SchedSummary.ActiveMachines Is Nothing Then SchedSummary.ActiveMachines = New Dictionary(Of String, MELRADEX_ActiveMachine)
                    If ServiceLicenses.Activations IsNot Nothing Then
                        For Each MELRADEXMachine In ServiceLicenses.Activations
                            Dim MachineKey As String = MELRADEXMachine.ComputerName.ToUpperInvariant()
                            ' Same upper-cased key and free-seat test as the SyncLock loop. A
                            ' machine already in m_SyncEndpointStatusMachines is neither counted
                            ' again nor replaced.
                            If Not Me.m_SyncEndpointStatusMachines.ContainsKey(MachineKey) AndAlso SchedLicenses.WorkstationsAvailable > 0 Then
                                'This is a NoBlock (never use more than the licensed # of users) warning
                                'If we are a normal blocking service, then ScheduleLicense will refuse to start jobs beyond license limit
                                SchedLicenses.WorkstationsAvailable -= 1
                                SchedSummary.UsedWrksta += 1
                                m_NeedLicenseSave = True

                                Me.m_SyncEndpointStatusMachines.Add(MachineKey, MELRADEXMachine)
                            End If
                        Next
                    End If

                    'Assign to the Sched Lic 
                    SchedLicenses.Activations = New List(Of MELRADEX_ActiveMachine)(Me.m_SyncEndpointStatusMachines.Values)
                    SchedSummary = Nothing

            End Select

            'Note, the save sets UsedWrksta/UsedDevs based on the SyncLock/ActiveMachines/ServersUsed
            If m_NeedLicenseSave Then
                'This will cause the Schedule loop to SaveLicenseChanges 
                SyncLock (m_LockNextScanTime)
                    ' m_NextScanTime is moved to now before m_WakeServiceEvent is signalled.
                    ' Whatever wakes on the event therefore already finds a scan due instead of
                    ' waiting for the time set earlier.
                    m_NextScanTime = DateTime.UtcNow
                End SyncLock
                m_WakeServiceEvent.Set()
            End If

            ' This is logged after the counts change, so together with the earlier entry the trace
            ' shows which machines were admitted.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Concat("SchedLicenses: ", SchedLicenses.ToString()), True, True)
            End If

        Catch eOuter As Exception
            ' Any failure is reported and not rethrown. The event source gets no exception, and
            ' SchedLicenses holds whatever was filled in before the failure.
            MELRADEX_AssertNotify(eOuter, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
            ' Pop and release run on every exit, including the early Exit Sub lines, pairing with
            ' the push and WaitOne at the top.
            m_LockLicenses.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the local license. When m_NeedLicenseSave is set, it first merges into the summaries
    ''' the status machines that did not come from the primary license, then saves. After that it
    ''' rebuilds m_SyncLockStatusMachines and m_SyncEndpointStatusMachines from the summaries'
    ''' active machines. It takes m_LockLicenses itself, so it can be called whether or not the
    ''' caller's thread already holds that mutex.
    ''' </summary>
    Private Sub RefreshLicenses()
        Dim nRoutine As Integer
        Dim nError As Integer
        Dim xError As String
        Try

            m_LockLicenses.WaitOne()
            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.RefreshLicenses", ProcIds.StatusComService)

            ' The license object is created on first use and kept, so later calls reuse it and the
            ' summaries it holds.
            If m_cSyncLicense Is Nothing Then
                m_cSyncLicense = New SyncLicense(cMELRADEX, cSyncCommon, Me.ServiceSet, Me.ServerSet, Nothing)
            End If

            'Get the "Latest" local license from the Service...
            m_NeedLicenseRefresh = False
            xError = Nothing
            ' m_NeedLicenseRefresh is cleared before this fetch, so a request that sets it again
            ' while the fetch runs is still pending afterwards.
            m_cSyncLicense.GetLicenses(False, False, "", "", "", "", "", "", nError, False, Nothing, "", xError)
            ' The flag is cleared before the merge, so a failure during the merge leaves it
            ' cleared and the next call does not repeat the merge.
            If m_NeedLicenseSave Then
                m_NeedLicenseSave = False
                Dim SchedSummary As MELRADEX_LicenseSummary = m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncLock)
                For Each MELRADEXMachine In Me.m_SyncLockStatusMachines.Values
                    If MELRADEXMachine.FromPrimaryLicense Then
                        'SPI Client Scheduler and GlobalSyncLock already reported this as a used workstation
                        'No need to hold onto it, and no need to display a license server occupied warning
                    Else
                        'This may be a license server machine from some other source
                        If SchedSummary.ActiveMachines Is Nothing Then SchedSummary.ActiveMachines = New Dictionary(Of String, MELRADEX_ActiveMachine)
                        Dim NewMachineKey As String = MELRADEXMachine.Key
                        ' A machine is added only if its key is new to the summary and a seat is
                        ' free. For example, Workstations 5 with UsedWrksta 4 admits one machine.
                        ' The next one finds 5 − 5 = 0 and is left out of the summary.
                        If Not SchedSummary.ActiveMachines.ContainsKey(NewMachineKey) AndAlso
                         ((SchedSummary.Workstations - SchedSummary.UsedWrksta) > 0) Then
                            SchedSummary.UsedWrksta += 1
                            SchedSummary.UpdatePending = True
                            MELRADEXMachine.FromTempLicense = True
                            SchedSummary.ActiveMachines.Add(NewMachineKey, MELRADEXMachine)
                        End If
                    End If
                Next
                SchedSummary = Nothing

                ' Same merge for SyncEndpoint, using its summary, named LockSummary here, and
                ' m_SyncEndpointStatusMachines.
                Dim LockSummary As MELRADEX_LicenseSummary = m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncEndpoint)
                For Each MELRADEXMachine In Me.m_SyncEndpointStatusMachines.Values
                    ' Machines from the primary license are skipped here, as in the SyncLock loop.
                    If MELRADEXMachine.FromPrimaryLicense Then
                    Else
                        If LockSummary.ActiveMachines Is Nothing Then LockSummary.ActiveMachines = New Dictionary(Of String, MELRADEX_ActiveMachine)
                        Dim NewMachineKey As String = MELRADEXMachine.Key
                        If Not LockSummary.ActiveMachines.ContainsKey(NewMachineKey) AndAlso
                         ((LockSummary.Workstations - LockSummary.UsedWrksta) > 0) Then
                            LockSummary.UsedWrksta += 1
                            LockSummary.UpdatePending = True
                            MELRADEXMachine.FromTempLicense = True
                            LockSummary.ActiveMachines.Add(NewMachineKey, MELRADEXMachine)
                        End If
                    End If
                Next
                LockSummary = Nothing

                ' The save runs once, after both products are merged, and only when
                ' m_NeedLicenseSave was set on entry.
                m_cSyncLicense.SaveLicenseChanges(0, 0, False, False)
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(m_cSyncLicense.DisplayLicenses, True, True)
            End If

            'No matter why we are here, we MUST refresh both the synclock and syncendpoint status machines
            Dim SNMachine As MELRADEX_ActiveMachine
            ' Both dictionaries are cleared and refilled from the summaries. Any machine the merge
            ' could not fit, or that the fetched license no longer lists, therefore drops out, and
            ' ServiceSet_StatusLicenseUpdate may admit it again on a later report.
            Me.m_SyncLockStatusMachines.Clear()
            If m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncLock).ActiveMachines IsNot Nothing Then
                For Each MELRADEXMachine In m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncLock).ActiveMachines.Values
                    SNMachine = MELRADEXMachine
                    ' Entries are keyed by upper-cased computer name. If two active machines share
                    ' that name, Add throws, control goes to the Catch, and the rebuild stops
                    ' partway.
                    Me.m_SyncLockStatusMachines.Add(SNMachine.ComputerName.ToUpperInvariant, MELRADEXMachine)
                    SNMachine = Nothing
                Next
            End If

            ' Same rebuild for SyncEndpoint. A summary without an ActiveMachines dictionary leaves
            ' this status dictionary empty.
            Me.m_SyncEndpointStatusMachines.Clear()
            If m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncEndpoint).ActiveMachines IsNot Nothing Then
                For Each MELRADEXMachine In m_cSyncLicense.cMELRADEXLicense.LicenseSummary(ProductIds.SyncEndpoint).ActiveMachines.Values
                    SNMachine = MELRADEXMachine
                    Me.m_SyncEndpointStatusMachines.Add(SNMachine.ComputerName.ToUpperInvariant, MELRADEXMachine)
                    SNMachine = Nothing
                Next
            End If


        Catch eInner As Exception
            ' Failures are reported and not rethrown, so a caller such as
            ' ServiceSet_StatusLicenseUpdate carries on with whatever state was reached.
            MELRADEX_AssertNotify(eInner, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
            m_LockLicenses.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Reacts to object changes reported by the service set, counting only changes to a whole
    ''' schedule. Such a change makes a scan due now. A schedule that has stopped, failed or warned
    ''' is also dropped from m_StartedSchedules. Unlike the license handlers, this takes no
    ''' m_LockLicenses, only the two object locks below.
    ''' </summary>
    Private Sub ServiceSet_StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid) Handles ServiceSet.StatusObjectChange
        Dim nRoutine As Integer
        Try

            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ServiceSet_StatusObjectChange", ProcIds.StatusComService)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(ObjectChange.ToString(), True, True)
            End If

            With ObjectChange
                ' RelationId 0 with a nonzero ScheduleId marks a change to a whole schedule.
                ' Changes to a relation, or with no schedule, are ignored.
                If (.RelationId = 0) AndAlso (.ScheduleId <> 0) Then
                    'Some job schedule has changed...
                    If .NewStatus = JobObjectStatus.JobStopped OrElse _
                     .NewStatus = JobObjectStatus.JobError OrElse _
                     .NewStatus = JobObjectStatus.JobWarning Then
                        'And that schedule is no longer running, so clear tracker for it. 
                        SyncLock (m_StartedSchedules)
                            ' The entry was written by ProcessCommand when it launched the job.
                            ' Removing it means the schedule no longer counts as started.
                            If m_StartedSchedules.ContainsKey(.ScheduleId) Then
                                m_StartedSchedules.Remove(.ScheduleId)
                            End If
                        End SyncLock
                    End If
                    ' Every schedule-level change, not only a stop, makes a scan due now and
                    ' signals the wake event, the same pairing used after license changes.
                    SyncLock (m_LockNextScanTime)
                        m_NextScanTime = DateTime.UtcNow
                    End SyncLock
                    m_WakeServiceEvent.Set()
                End If
            End With

        Catch eOuter As Exception
            MELRADEX_AssertNotify(eOuter, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
        End Try
    End Sub
#End Region

#Region "Command Server Messages"
    ''' <summary>
    ''' Handles one command from the command server. It runs the action for the CommandType and
    ''' records any failure in Command.ExData. In the Finally it sends the completion back, except
    ''' for JobActivityQuery, and publishes the schedule's status when Published was set. The helper
    ''' methods rethrow their errors, so those errors reach ExData through the Catch here.
    ''' </summary>
    Private Sub ProcessCommand(Command As CommandRequest)
        Dim nRoutine As Integer
        Dim Published As Boolean
        Dim SchedID As Integer
        Try

            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessCommand", ProcIds.StatusComService)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(Command.ToString(), True, True)
            End If

            With Command
                ' The result fields are cleared first so the completion carries only what this
                ' command produces, not values the requester sent.
                .ExData = Nothing
                .FileVerisons = Nothing
                .PermissionsGranted = Nothing
                Select Case .CommandType
                    Case Is = CommandRequest.CommandTypes.JobStart
                        ' The command text is parsed only when the command names neither a
                        ' schedule nor a relation. Otherwise the ids it carries are used as given.
                        If .ScheduleId = 0 AndAlso .RelationId = 0 Then
                            ParseCommandText(Command)
                        End If
                        ' The Security table is reloaded from the database on each start request.
                        ' Rights are then computed for the command's folder, schedule and relation
                        ' and the requestor's groups, so changes made since the last request
                        ' apply.
                        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, False, False, "")
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security, False, 0)
                        Dim cObjSecurity As New SyncObjSecurity(cMELRADEX, cSyncCommon)
                        .PermissionsGranted = cObjSecurity.EffectiveRights(.FolderId, .ScheduleId, .RelationId, _
                         cSyncDBAccess.Tables.Security, True, .RequestorGroups)
                        cObjSecurity.Dispose()
                        cObjSecurity = Nothing
                        ' The start goes ahead when the granted rights overlap the JobStart and
                        ' JobStart_Script mask. With no overlap, a security error goes into
                        ' ExData, nothing is launched, and Published stays False.
                        If CBool(.PermissionsGranted And (PermissionGrantedFlags.JobStart + PermissionGrantedFlags.JobStart_Script)) = False Then
                            .ExData = New MELRADEXExceptionData(0, MELRADEX_Msg(5503), EventSeverity.MELRADEXError, EventCategory.Security)
                        Else
                            Dim SyncFilesPathKey As String = AppPath

                            'NOTE: we will now check for a 64 bit file and submit that for execution on x64 database systems that support
                            'VIRTUAL::program files (x86) folder file based DSN. 
                            'This is the only Vista and up condition that we care about at this time.
                            If cAdoNet.IsSqlServer AndAlso cMELRADEX.MELRADEX_IsVista() AndAlso cMELRADEX.Is_x64 Then
                                Dim vFlags As Object = Nothing
                                cAdoNet.ExecuteCmd(String.Concat("Select Flags from Schedules where ScheduleId=", .ScheduleId), _
                                    CommandType.Text, 600, Nothing, Nothing, vFlags, True)
                                ' SyncFiles64.exe is chosen only when all three platform tests
                                ' pass and the schedule's Flags value has the Is64BitJob bit. If
                                ' the query leaves vFlags as Nothing, SyncFiles.exe is used.
                                If vFlags IsNot Nothing AndAlso CBool(CInt(vFlags) And DBTables.SchedulesRow.FlagsDef.Is64BitJob) Then
                                    SyncFilesPathKey &= "SyncFiles64.exe "
                                Else
                                    SyncFilesPathKey &= "SyncFiles.exe "
                                End If
                            Else
                                SyncFilesPathKey &= "SyncFiles.exe "
                            End If
                            ' The trailing space on the file name separates it from CommandText,
                            ' which follows as the program's arguments. With Wait set to False,
                            ' Shell returns once the process is started, so this thread does not
                            ' wait for the job to finish.
                            Shell(String.Concat(SyncFilesPathKey, Command.CommandText), AppWinStyle.NormalFocus, False, -1)
                            ' The start time is stored in UTC under the schedule id. The indexer
                            ' overwrites an earlier entry instead of throwing, and
                            ' ServiceSet_StatusObjectChange removes it when the schedule stops,
                            ' fails or warns.
                            SyncLock m_StartedSchedules
                                m_StartedSchedules(.ScheduleId) = DateTime.UtcNow
                            End SyncLock

                            Dim objBlank As Object = Nothing
                            ' Jet binds the ? markers by position, so the values array must stay
                            ' in placeholder order. The other providers bind by the @ names. Both
                            ' paths write the start time and this computer's name into the
                            ' schedule row.
                            If cAdoNet.IsJet Then
                                cAdoNet.ExecuteCmd("Update Schedules Set LastStarted=?, SchedulerUsed=?" & _
                                    " where ScheduleId=? ", CommandType.Text, 600, _
                                    New Object() {Date.UtcNow, MachineName.LocalMachine.ComputerName, .ScheduleId}, _
                                    New String() {"@CurDate", "@SchedulerUsed", "@ScheduleId"}, objBlank, False)
                            Else
                                cAdoNet.ExecuteCmd("Update Schedules Set LastStarted=@CurDate, SchedulerUsed=@SchedulerUsed" & _
                                    " where ScheduleId=@ScheduleId ", CommandType.Text, 600, _
                                    New Object() {Date.UtcNow, MachineName.LocalMachine.ComputerName, .ScheduleId}, _
                                    New String() {"@CurDate", "@SchedulerUsed", "@ScheduleId"}, objBlank, False)
                            End If

                            ' Published is set only after the launch and the row update, so a
                            ' failure earlier in this case publishes nothing.
                            Published = True
                            SchedID = .ScheduleId
                        End If

                    ' Trace requests act on this service's own log. The MemoryMon bit starts or
                    ' stops memory statistics on every trace request, whatever its RequestType.
                    Case Is = CommandRequest.CommandTypes.TraceLog
                        With .RequestTrace
                            If CBool(.LogDetailLevel And LogDetailLevels.MemoryMon) Then
                                cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            Else
                                cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                            End If

                            Select Case .RequestType
                                Case Is = RequestTrace.RequestTypes.LogTraceStartLine
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                                Case Is = RequestTrace.RequestTypes.LogTraceWrap
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                                Case Is = RequestTrace.RequestTypes.LogTraceStop
                                    cMELRADEX.cMELRADEXLog.LogStop()
                                ' Split closes the current log and opens a new one with the same
                                ' arguments as LogTraceStartLine.
                                Case Is = RequestTrace.RequestTypes.LogTraceSplit
                                    cMELRADEX.cMELRADEXLog.LogStop()
                                    cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                                Case Is = RequestTrace.RequestTypes.LogTraceDumpFull
                                    cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                                Case Is = RequestTrace.RequestTypes.LogTraceDumpToEndOfError
                                    cMELRADEX.cMELRADEXLog.DumpWrapTrace(True)
                            End Select
                        End With

                    Case Is = CommandRequest.CommandTypes.JoblessNotify
                        'Must publish job object change so administrative interface will refresh vortex(s) 
                        'even though we did not actually start a schedulable object.
                        Published = True

                    ' SchedID stays 0 here, so the status published in the Finally is not tied to
                    ' one schedule. Published is set even when ProcessSyncEndpointJob returns
                    ' early with a warning in ExData.
                    Case CommandRequest.CommandTypes.StartSyncEndpointJob
                        ProcessSyncEndpointJob(Command)
                        Published = True

                    ' Errors from ProcessJobLog still reach ExData through the Catch. For this
                    ' type, though, the Finally skips the completion, so those errors are not sent
                    ' to the requester.
                    Case CommandRequest.CommandTypes.JobActivityQuery
                        ProcessJobLog(Command)
                        'No objchng notify needed for query

                    Case CommandRequest.CommandTypes.SyncEndpointJobDisable, _
                     CommandRequest.CommandTypes.SyncEndpointJobEnable
                        ' ProcessSyncEndpointEnableDisable writes the new status and sends its own
                        ' object change. The publish in the Finally then uses this schedule's id.
                        ProcessSyncEndpointEnableDisable(Command)
                        Published = True
                        SchedID = Command.ScheduleId
                        'Schedulable Object Change Notify comes from within

                    Case CommandRequest.CommandTypes.JobAlertQuery
                        'Note not security restricted. confidental info not leaked. Just flags about the protected schedule
                        ProcessAlertQuery(Command)

                    ' This is the same fresh security check as a job start, but made against the
                    ' JobStop rights.
                    Case CommandRequest.CommandTypes.JobAlertSatisfy
                        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, False, False, "")
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security, False, 0)
                        Dim cObjSecurity As New SyncObjSecurity(cMELRADEX, cSyncCommon)
                        .PermissionsGranted = cObjSecurity.EffectiveRights(.FolderId, .ScheduleId, .RelationId, _
                         cSyncDBAccess.Tables.Security, True, .RequestorGroups)
                        cObjSecurity.Dispose()
                        cObjSecurity = Nothing
                        If CBool(.PermissionsGranted And (PermissionGrantedFlags.JobStop + PermissionGrantedFlags.JobStop_Script)) = False Then
                            .ExData = New MELRADEXExceptionData(0, _
                                String.Concat("You lack sufficient permissions to resolve Alerts for this job. ", _
                                    "Job Stop permission is required. "), EventSeverity.MELRADEXError, EventCategory.Security)
                        Else
                            ProcessSatisfyAlert(Command)
                            Published = True
                            SchedID = Command.ScheduleId
                        End If

                    Case CommandRequest.CommandTypes.RetrySchedule
                        ProcessRetryAlert(Command)
                        'There is no Objchng Notify because the next signal from DB will cause the client to query the proper job/comserver

                    Case Else
                        'Schedulers are mostly and HTM/XML interface servers to the command routing server
                        Throw New ApplicationException(String.Format("CommandType={0} is not supported by the Scheduler. ", _
                         .CommandType.ToString))
                End Select
            End With

        Catch eOuter As Exception
            ' Any failure, including an unsupported CommandType from Case Else, is reported and
            ' placed in ExData. The requester receives it with the completion, and the exception
            ' does not escape this method.
            cSyncCommon.DebugNotify(eOuter, "", MsgBoxStyle.Critical)
            Command.ExData = New MELRADEXExceptionData(eOuter)
        Finally
            If Command.CommandType <> CommandRequest.CommandTypes.JobActivityQuery Then
                'This happens not only in the destructor but after each command (except Query).
                StatusServer.StatusSendCommandCompletion(Command)
            End If
            ' Publishing runs after the completion has been sent.
            If Published Then
                PublishScheduleStatus(SchedID, False)
            End If
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a sync endpoint schedule's Status column to 'R' to enable or 'H' to disable. An enabled
    ''' schedule gets an in-memory job with a fresh run id. The method then reloads Schedules and
    ''' sends the object change for that row. Errors are attached and rethrown for ProcessCommand to
    ''' return in ExData.
    ''' </summary>
    Private Sub ProcessSyncEndpointEnableDisable(Command As CommandRequest)
        Dim nRoutine As Integer
        Try
            Dim NewStatus As String
            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessSyncEndpointEnableDisable", ProcIds.StatusComService)
            ' Any command type other than SyncEndpointJobDisable leaves 'R'. ProcessCommand calls
            ' this only for the enable and disable commands.
            NewStatus = "R"
            If Command.CommandType = CommandRequest.CommandTypes.SyncEndpointJobDisable Then
                NewStatus = "H"
            End If
            cAdoNet.ExecuteCmd(String.Format("Update Schedules Set Status='{0}' Where ScheduleId={1}", _
                NewStatus, Command.ScheduleId), CommandType.Text, 600, Nothing, Nothing, Nothing, False)

            If NewStatus = "R" Then
                'Create the In-Memory Engine for a job that is not supposed to be held
                Dim MemSEJ As ActiveSyncEndpointJob = Nothing
                ' The entry lives in ActiveSyncEndpointJob.ActiveSyncEndpointJobs, the same table
                ' ProcessJobLog uses. An existing entry keeps its state, and only a missing one is
                ' created.
                If Not ActiveSyncEndpointJob.ActiveSyncEndpointJobs.TryGetValue(Command.ScheduleId, MemSEJ) Then
                    MemSEJ = New ActiveSyncEndpointJob
                    MemSEJ.ScheduleId = Command.ScheduleId
                    ActiveSyncEndpointJob.ActiveSyncEndpointJobs.Add(Command.ScheduleId, MemSEJ)
                End If
                'Guarantees all the job type specific settings are read in if this is a rollback
                MemSEJ.GetNewExecId(cSyncDBAccess)
            End If

            ' Schedules is refilled so the row passed to SendObjChange carries the status just
            ' written.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
            SendObjChange(cSyncDBAccess.Tables.Schedules.FindByScheduleId(Command.ScheduleId))

        Catch eInner As Exception
            MELRADEX_AssertErrAttach(eInner, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the requesting machine is a registered server of this database with sync
    ''' endpoint enabled, then hands the request to SyncEndpointUtil with that server's id. A
    ''' refusal is returned as a warning in ExData without an exception, and ProcessCommand still
    ''' publishes.
    ''' </summary>
    Private Sub ProcessSyncEndpointJob(Command As CommandRequest)
        Dim nRoutine As Integer
        Try
            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessSyncEndpointJob", ProcIds.StatusComService)

            'SyncEndpoints now can submit a request from any SAN Reader server
            'Labor distribution is (1) source (2) target for each job step. This method is executed on #1, the source.

            ServerSet.InitializeFromDatabase()
            ' Servers are reloaded from the database first, so a server registered since the last
            ' load is found. The command is stamped with this database's GUID. Only a server with
            ' that GUID and the requestor's name, compared without regard to case, matches.
            Command.DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
            Dim SchedSerInfo = (From s In ServerSet.Servers Where s.DBGuid = Command.DBGuid AndAlso s.ServerName.Equals(Command.RequestorMachine, StringComparison.InvariantCultureIgnoreCase) _
             Select s).FirstOrDefault

            ' The refusals are tested in order: no matching server; neither sync endpoint flag
            ' set; the client flag set but not enabled. Only a server with
            ' SyncEndpointClientEnabled set gets past all three, whatever its other flag.
            If SchedSerInfo Is Nothing Then
                Command.ExData = New MELRADEXExceptionData(0, _
                    String.Format(MELRADEX_Msg(6219) & MELRADEX_Msg(6216), Command.RequestorMachine), _
                    EventSeverity.Warning, EventCategory.Communication)
                Exit Sub
            ElseIf CBool(SchedSerInfo.Flags And MELRADEXServerItem.ServersFlags.SyncEndpointClient) = False AndAlso _
             CBool(SchedSerInfo.Flags And MELRADEXServerItem.ServersFlags.SyncEndpointClientEnabled) = False Then
                Command.ExData = New MELRADEXExceptionData(0, _
                    String.Format(MELRADEX_Msg(6460) & MELRADEX_Msg(6221), Command.RequestorMachine), _
                    EventSeverity.Warning, EventCategory.Communication)
                Exit Sub
            ElseIf CBool(SchedSerInfo.Flags And MELRADEXServerItem.ServersFlags.SyncEndpointClientEnabled) = False Then
                Command.ExData = New MELRADEXExceptionData(0, _
                    String.Format(MELRADEX_Msg(6461) & MELRADEX_Msg(6221), Command.RequestorMachine), _
                    EventSeverity.Warning, EventCategory.Communication)
                Exit Sub
            End If

            Dim EndpointUtil = New SyncEndpointUtil
            EndpointUtil.ProcessSyncEndpointJobRequest(cAdoNet, Command, SchedSerInfo.ServerId, ServiceSet, ServerSet)

        Catch eInner As Exception
            MELRADEX_AssertErrAttach(eInner, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the job activity that a sync endpoint reports for its schedule to the job log, one
    ''' entry a line of CommandText, under the run the schedule's log is in. A line that begins with
    ''' the job's start message opens a new run (a new ExecId) as a job start entry, and the agent
    ''' version it names is stored for the requesting computer. Nothing is sent back.
    ''' </summary>
    Private Sub ProcessJobLog(Command As CommandRequest)
        Dim nRoutine As Integer
        Try
            nRoutine = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessJobLog", ProcIds.StatusComService)
            ' The in-memory job is shared with ProcessSyncEndpointEnableDisable and kept between
            ' commands. ExecId and EventNum therefore continue from one report to the next for the
            ' same schedule.
            Dim MemSEJ As ActiveSyncEndpointJob = Nothing
            If Not ActiveSyncEndpointJob.ActiveSyncEndpointJobs.TryGetValue(Command.ScheduleId, MemSEJ) Then
                MemSEJ = New ActiveSyncEndpointJob
                MemSEJ.ScheduleId = Command.ScheduleId
                ActiveSyncEndpointJob.ActiveSyncEndpointJobs.Add(Command.ScheduleId, MemSEJ)
            End If
            ' A Nothing CommandText is read as an empty string and yields no entries. Blank lines,
            ' including the one after a trailing CrLf, are skipped and use no event number.
            For Each Line As String In Split(If(Command.CommandText, ""), vbCrLf)
                If Len(Line) = 0 Then Continue For
                Dim Severity As Short = CShort(EventSeverity.Information)
                Dim Category As Short = CShort(EventCategory.None)
                ' An ExecId of 0 means no run is open yet, so the first line written for a new
                ' in-memory job opens a run even when it is not a start message.
                If Line.StartsWith(MemSEJ.JobStartMsg) OrElse MemSEJ.ExecId = 0 Then
                    MemSEJ.GetNewExecId(cSyncDBAccess)
                    ' EventNum restarts with each run, so the opening line is event 1 of the new
                    ' ExecId. For example, with a run open at event 4, the lines "a", a start line
                    ' and "b" are written as event 5, then events 1 and 2 under a new ExecId.
                    MemSEJ.EventNum = 0
                    UpdateEndpointClientVersion(Line, Command.RequestorMachine)
                    ' The job start entry, which the log purge keeps until last.
                    Severity = 20
                    Category = 1
                End If
                MemSEJ.EventNum += 1
                ' The description, agent and user are cut to 255, 254 and 254 characters.
                ' EventTime is the UTC time of the insert, not the time the endpoint recorded the
                ' event.
                Dim Values As Object() = {MemSEJ.ExecId, MemSEJ.EventNum, Date.UtcNow, Severity, Category, Left(Line, 255), Left(Command.RequestorMachine, 254), Command.ScheduleId, Command.RelationId, Left(Command.RequestorUserId, 254)}
                Dim Names As String() = {"@ExecId", "@EventNum", "@EventTime", "@EventSeverity", "@EventCategory", "@EventDesc", "@AgentName", "@ScheduleId", "@RelationId", "@UserId"}
                ' As in ProcessCommand, Jet takes positional ? markers bound in the order of
                ' Values, while the other providers bind the @ names. One insert is issued per
                ' line.
                If cAdoNet.IsJet Then
                    cAdoNet.ExecuteCmd("Insert Into JobLog (ExecId, EventNum, EventTime, EventSeverity, EventCategory, EventDesc, AgentName, ScheduleId, RelationId, UserId) Values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                                       CommandType.Text, 600, Values, Names, Nothing, False)
                Else
                    cAdoNet.ExecuteCmd("Insert Into JobLog (ExecId, EventNum, EventTime, EventSeverity, EventCategory, EventDesc, AgentName, ScheduleId, RelationId, UserId) Values (@ExecId, @EventNum, @EventTime, @EventSeverity, @EventCategory, @EventDesc, @AgentName, @ScheduleId, @RelationId, @UserId)",
                                       CommandType.Text, 600, Values, Names, Nothing, False)
                End If
            Next

        Catch eInner As Exception
            MELRADEX_AssertErrAttach(eInner, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nRoutine)
        End Try
    End Sub

#End Region
End Class
