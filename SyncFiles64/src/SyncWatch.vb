' Keeps the state that drives change-journal monitoring for the sync job: per-alarm timers with
' their due times, a set of wait handles and the queue low date. PrepareMonitor holds the
' LockTables mutex while it resets retry counters, reschedules held and synchronize queue rows for
' relations whose roots are all valid, and lowers DBQueueLowDate to the earliest queued run time.
' AddAlarm arms a timer, and when an alarm fires MELRADEXAlarm_Alarm sets the work-ready event
' that is first in m_EventWaits. Every change to DBQueueLowDate goes on to NewJournalItemAdded,
' and StopMonitoringRelation sends a per-root request that ends journal monitoring.
Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports QuaroTo
Imports SyncCommonLib

Partial Friend Class SyncWatch
    Implements IDisposable

#Region "Consts and Variables"

    Private Const ModuleName As String = "SyncWatch"

    ''' <summary>
    ''' Times are in milliseconds, so ONE_DAY works out to 24 * 60 * 60 * 1000 = 86,400,000.
    ''' </summary>
    Const ONE_SECOND As Integer = 1000
    Const ONE_MINUTE As Long = 60 * ONE_SECOND
    Const ONE_HOUR As Long = 60 * ONE_MINUTE
    Const ONE_DAY As Long = 24 * ONE_HOUR

    Private m_SyncDBFolder As String
    Private m_SyncDBDirAndFile As String
    Public PropChangeToken As Integer
    ''' <summary>
    ''' Both arrays are sized up to AlarmPropChangeNotifyMax and indexed by alarm kind; timers are
    ''' created only from index 1, so slot 0 of m_Timers stays Nothing.
    ''' </summary>
    Private m_Timers(SyncWatch.EnumTimerAlarms.AlarmPropChangeNotifyMax) As MELRADEXTimer
    Private m_AlarmTimes(SyncWatch.EnumTimerAlarms.AlarmPropChangeNotifyMax) As Date
    Private m_RelationIdList As String
    Public ActiveInterval As Integer
    Public BetweenIntervals As Boolean
    Friend RetryJournalLockRequest As Boolean

    Private m_Intervals() As SyncScheduling.TInterval
    Private m_UncachedDBQueueEntries As Boolean = True
    Private m_MinTimeForProcessQueue As Date = #1900-1-1#
    Private m_EventWaits() As WaitHandle
    Private m_NeedToWriteQueue As New Queue(Of ZendaTec.FileTaskRequest)
    Private m_NeedToWriteLock As New Object
    Private m_FlushingChangeJournal As Boolean = False
    Public WriteQueueCollectionLock As New Mutex(False)
    Private m_MonitorLocks As Boolean
    ''' <summary>
    ''' Created already signaled, so the first wait on m_EventWaits returns at once without needing
    ''' an alarm or a queued item.
    ''' </summary>
    Private m_WorkIsReadyEvent As New ManualResetEvent(True)

    Private _TimeForNextJrnlWork As Date = #1900-1-1#
    Private Property m_TimeForNextJrnlWork() As Date
        Get
            Return Me._TimeForNextJrnlWork
        End Get
        Set(ByVal value As Date)
            ' Writes the log line only when the value really changes; setting the same time again
            ' does nothing.
            If value <> Me._TimeForNextJrnlWork Then
                Me._TimeForNextJrnlWork = value
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TimeForNextJrnlWork.ToLocalTime={0}", Me._TimeForNextJrnlWork.ToLocalTime))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Signals that work is ready to be processed
    ''' </summary>
    Friend Sub SignalWorkIsReady()
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Signal WorkIsReadyEvent")
        m_WorkIsReadyEvent.Set()
    End Sub

    ''' <summary>
    ''' The high starting value lets any real queued run time lower it in PrepareMonitor's
    ''' comparison.
    ''' </summary>
    Private _DBQueueLowDate As Date = #2089-8-15#
    Friend Property DBQueueLowDate() As Date
        Get

            Return Me._DBQueueLowDate
        End Get
        Set(ByVal value As Date)
            ' NewJournalItemAdded is called only on a real change, so assigning the current value
            ' again does not fire it a second time.
            If Me._DBQueueLowDate <> value Then
                Me._DBQueueLowDate = value
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("DBQueueLowDate: " & Me._DBQueueLowDate)
                NewJournalItemAdded(Me._DBQueueLowDate)
            End If
        End Set
    End Property

    Public ReadOnly Property SyncDBDirAndFile() As String
        Get
            Return m_SyncDBDirAndFile
        End Get
    End Property

    Public ReadOnly Property SyncDBFolder() As String
        Get
            Return m_SyncDBFolder
        End Get
    End Property

    Public ReadOnly Property RelationIdList() As String
        Get
            Return m_RelationIdList
        End Get
    End Property

    Public ReadOnly Property FlushingChangeJournal() As Boolean
        Get
            Return m_FlushingChangeJournal
        End Get
    End Property

    Friend Property FlushMinTime As Date = #1900-1-1#

#End Region

#Region "Alarms"
    ''' <summary>
    ''' Starts the alarm timer so that it fires at the given time
    ''' </summary>
    Friend Sub AddAlarm(ByVal DateTime As Date, ByVal ItemData As SyncWatch.EnumTimerAlarms)
        Const RoutineName As String = "AddAlarm"
        Dim MELRADEXHandle As Integer
        Try
            MELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

            ' A running alarm is only moved earlier: asking for the same or a later time while the
            ' timer is enabled keeps the earlier alarm.
            If m_Timers(ItemData).Enabled AndAlso DateTime >= m_AlarmTimes(ItemData) Then
                Exit Sub
            End If

            ' The interval is the milliseconds until the target time plus a 15 ms margin. A target
            ' 500 ms ahead gives 515; one a full second in the past gives -985, which the next
            ' check turns into 10 so the alarm still fires at once.
            Dim AlarmInterval As Double = DateTime.Subtract(Date.UtcNow).TotalMilliseconds
            AlarmInterval += 15
            If AlarmInterval <= 2 Then
                AlarmInterval = 10
            ElseIf AlarmInterval > Integer.MaxValue Then
                ' Values above Integer.MaxValue milliseconds (about 24.8 days) are capped here, so
                ' a far target fires early rather than overflowing.
                AlarmInterval = Integer.MaxValue
            End If

            ' The due time is saved before the timer starts, so a later AddAlarm call compares
            ' against this value.
            m_AlarmTimes(ItemData) = DateTime
            m_Timers(ItemData).Interval = AlarmInterval
            m_Timers(ItemData).StartTimer(0)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Stops one alarm timer, or all of them when ItemData is 0
    ''' </summary>
    Public Sub CancelTimers(ByVal ItemData As SyncWatch.EnumTimerAlarms)
        ' Zero means all timers; the loop starts at 1 because slot 0 has no timer. In this branch
        ' the saved alarm times are left unchanged.
        If ItemData = 0 Then
            For indx As Integer = 1 To UBound(m_Timers)
                m_Timers(indx).StopTimer()
            Next
            Exit Sub
        End If

        ' Moving the saved time far ahead means that any later AddAlarm for this slot counts as
        ' earlier.
        m_AlarmTimes(ItemData) = #2099-1-1#
        m_Timers(ItemData).StopTimer()
    End Sub
#End Region

#Region "StopMonitoringRelation"
    ''' <summary>
    ''' Stops the journal monitoring of all roots of a relation
    ''' </summary>
    Public Sub StopMonitoringRelation(ByVal RelationIndex As Integer)
        Const RoutineName As String = "StopMonitoringRelation"
        Dim MELRADEXHandle As Integer
        Try
            MELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

            ' Relations that are empty or do not use the change journal have no journal monitoring
            ' to stop.
            If JobSet(RelationIndex, False) Is Nothing OrElse Not JobSet(RelationIndex, False).UseChangeJournal Then
                Exit Sub
            End If

            ' Roots are indexed from 1. Only roots that are valid, still monitored and
            ' journal-connected are handled.
            For RootIndex As Integer = 1 To JobSet(RelationIndex, False).Roots.Count
                If JobSet(RelationIndex, False).Roots.Item(RootIndex) IsNot Nothing AndAlso _
                    JobSet(RelationIndex, False).Roots.Item(RootIndex).IsValid AndAlso _
                    JobSet(RelationIndex, False).Roots.Item(RootIndex).MonitorDir AndAlso _
                    JobSet(RelationIndex, False).Roots.Item(RootIndex).ComService.JrnlConnected Then

                    ' MonitorDir is cleared before the request is sent, so the root counts as no
                    ' longer monitored even if the request below fails.
                    JobSet(RelationIndex, False).Roots.Item(RootIndex).MonitorDir = False

                    ' When bit value 2 of CancelFlags is set, the request is skipped and only a
                    ' log line is written.
                    If (CInt(CancelFlags) And 2) <> 0 Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Preserving Locks - No EndRelation will be sent. ")
                    Else
                        Dim Request As New RequestMonitor
                        Request.Flags = CType(0, RequestMonitor.RequestFlags)
                        Request.JobDisplayId = ServiceSet.JobDisplayId
                        Request.JobId = ServiceSet.JobId
                        Request.RelationId = JobSet(RelationIndex, False).Id
                        Request.RequestType = CType(7, RequestMonitor.RequestTypes)
                        Request.RootIndex = RootIndex
                        Request.RootPath = JobSet(RelationIndex, False).Roots.Item(RootIndex).Path
                        Request.Rules = Nothing
                        Request.StartJournalId = 0
                        Request.StartUSN = 0
                        Request.StopUSN = 0

                        ' A failure for one root is attached and the loop goes on to the remaining
                        ' roots. Errors outside this block are also attached but not rethrown, so
                        ' callers never see them.
                        Try
                            Dim Response As ResponseToRequest = JrnlMonRequest(JobSet(RelationIndex, False).Roots.Item(RootIndex).ComService, Request)
                            If Response.ExData IsNot Nothing Then
                                Throw Response.ExData.CreateMELRADEXException(cMELRADEX)
                            End If
                        Catch exRequest As Exception
                            cMELRADEX.MELRADEX_ErrAttach(0, MELRADEX_Msg(4475), True, False, -1, False, CType(0, MELRADEXCommon.EventSeverity), CType(0, MELRADEXCommon.EventCategory), exRequest, "")
                        End Try
                    End If
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXHandle)
        End Try
    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        Const RoutineName As String = "New"
        Dim MELRADEXHandle As Integer
        Try
            MELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

            'Start an array of wait events
            ReDim m_EventWaits(2)
            m_EventWaits(EnumWaitEvents.WorkIsReady) = m_WorkIsReadyEvent
            m_EventWaits(EnumWaitEvents.CompletedRequestIsReady) = cQueueMgr.CompletedRequestReady
            m_EventWaits(EnumWaitEvents.QueueJrnlAddisReady) = cQueueMgr.JrnlWorkQueued

            ' -1 means no interval is active yet.
            ActiveInterval = -1
            For ii As EnumTimerAlarms = EnumTimerAlarms.AlarmIntervalStarts To EnumTimerAlarms.AlarmPropChangeNotifyMax
                ' Every alarm slot starts with the far-future time, so the first AddAlarm for each
                ' kind is always accepted.
                m_AlarmTimes(ii) = #2099-1-1#
            Next

            'Create the timers
            For indx As Integer = 1 To UBound(m_Timers)
                m_Timers(indx) = New MELRADEXTimer(0, MELRADEXTimer.TimerTypes.SyncWatchAlarm)
                m_Timers(indx).EventType = Progress.EnumTimers.SyncWatch
                ' Each timer carries its own slot index as its alarm type, which links a timer to
                ' its EnumTimerAlarms entry.
                m_Timers(indx).AlarmType = CType(indx, EnumTimerAlarms)
            Next

            'Find the cache DB location
            If cAdoNet.IsJet AndAlso IO.File.Exists(cAdoNet.DatabasePath) Then
                Dim DBInfo As New MELRADEXPathInfo(cAdoNet.DatabasePath, False, False, 0, False, 0, "")
                Me.m_SyncDBDirAndFile = DBInfo.LocalPath.ToUpperInvariant
                Me.m_SyncDBFolder = cMELRADEX.MELRADEX_GetDirFromPath(m_SyncDBDirAndFile)
            End If

        Catch ex As Exception
            ' Construction failures are not thrown; they set SyncStatus to NotInitial_Error
            ' instead.
            AssertDebugNotify(ex)
            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.NotInitial_Error
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXHandle)
        End Try
    End Sub

#End Region

#Region "PrepareMonitor"
    ''' <summary>
    ''' This routine is only called under certain changes:
    ''' 1. When the synchronization service is first started
    ''' 2. When ANY update takes place to the jobset.  This includes adding or removing a relation or root, or even toggling
    '''     a property bit that would impact the range of files being monitored.
    ''' </summary>
    Private Sub PrepareMonitor()
        Const RoutineName As String = "PrepareMonitor"
        Dim MELRADEXHandle As Integer

        Try
            MELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)
            ' The mutex is released in Finally, and that includes the early Exit Sub just below,
            ' so no path leaves it held.
            cSyncCommon.LockTables.WaitOne()

            ' Preparation runs only while the status is below WaitForServiceStart.
            If cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.WaitForServiceStart Then
                Exit Sub
            End If

            'Do this in case it has been updated
            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.Undefined

            cSyncDBAccess.Tables.Queue.Clear()

            ' Resetting goes through the property, so NewJournalItemAdded sees the reset when the
            ' value differs.
            DBQueueLowDate = #2089-8-15#
            m_RelationIdList = ""

            For Relation_index As Integer = 1 To JobSet.Count
                If JobSet(Relation_index, False) IsNot Nothing Then

                    ' Builds a comma-separated list of the ids of non-empty relations, for example
                    ' "3,7", and clears the retry counters of their queue rows.
                    If Len(m_RelationIdList) > 0 Then m_RelationIdList &= ","
                    m_RelationIdList &= JobSet(Relation_index, False).Id.ToString
                    cAdoNet.ExecuteCmd("Update Queue Set FileRetries=0, OpenRetries=0 " & _
                    " Where RelationId=" & JobSet(Relation_index, False).Id.ToString _
                    & " and (FileRetries<>0 or OpenRetries<>0)")

                End If
            Next

            For Relation_index As Integer = 1 To JobSet.Count
                If JobSet(Relation_index, False) IsNot Nothing Then
                    ' Queue rescheduling happens only when every root of the relation is valid.
                    If JobSet(Relation_index, False).Roots.NumValidPaths = JobSet(Relation_index, False).Roots.Count Then

                        cSyncDBAccess.Tables.Queue.Clear()
                        'This logic moved here in 4.23.
                        Dim stsSYNCHRONIZE As New DateTime(2100, 1, 1)
                        'Note that we only set the Qrun = Orig Qrun when there are SYNCH items on top of the queue
                        Dim sCmd As String = String.Format("UPDATE Queue SET QRunTime=OrigQRunTime WHERE QRunTime={0} AND RelationId={1} and OrigQRunTime is not Null ", _
                        cAdoNet.SQLDateTime(stsSYNCHRONIZE, False), JobSet(Relation_index, False).Id)
                        ' Step one puts rows held at the marker time back to their original run
                        ' time, but only when one is stored.
                        cAdoNet.ExecuteCmd(sCmd)

                        'Strip out all the synchronize queue events AFTER releasing the above group
                        Dim DtNow As Date = Date.UtcNow
                        ' Step two runs after step one, so synchronize events are due now no
                        ' matter what step one restored.
                        sCmd = String.Format("UPDATE Queue SET QRunTime={0}, OrigQRunTime={0} WHERE EventType={1} AND RelationId={2} ", _
                           cAdoNet.SQLDateTime(DtNow, False), _
                           CInt(EventCategory.Synchronize), JobSet(Relation_index, False).Id)

                        cAdoNet.ExecuteCmd(sCmd)


                        'This statement is needed for cases where there are some tasks at lower priority
                        sCmd = String.Format("UPDATE Queue SET QRunTime={2} WHERE QRunTime={0} AND RelationId={1} ", _
                        cAdoNet.SQLDateTime(stsSYNCHRONIZE, False), JobSet(Relation_index, False).Id, _
                        cAdoNet.SQLDateTime(DateTime.UtcNow, False))
                        ' Step three moves rows still at the marker time, such as those with no
                        ' original run time, to now, so none stay held.
                        cAdoNet.ExecuteCmd(sCmd)

                        ' After rescheduling, this early low date makes the queue look due at once
                        ' and calls NewJournalItemAdded.
                        DBQueueLowDate = #2010-1-2#
                    End If

                    Dim dtCount As New DataTable
                    cAdoNet.FillDataTable("Select Count(Qid) as CountId, Min(QRunTime) as LowDate from Queue WHERE RelationId=" & JobSet(Relation_index, False).Id, _
                        Nothing, CommandType.Text, 600, Nothing, Nothing, False, dtCount, 0, Nothing, Nothing, False)
                    ' The relation's earliest run time replaces DBQueueLowDate only when it is
                    ' earlier. If a relation has no rows, Min returns DBNull and the value is left
                    ' alone.
                    If dtCount.Rows.Count > 0 AndAlso _
                        Not IsDBNull(dtCount.Rows(0).Item("CountId")) AndAlso _
                        Not IsDBNull(dtCount.Rows(0).Item("LowDate")) _
                    AndAlso CDate(dtCount.Rows(0).Item("LowDate")) < DBQueueLowDate Then
                        DBQueueLowDate = CDate(dtCount.Rows(0).Item("LowDate"))
                    End If
                    dtCount = Nothing

                End If
            Next Relation_index

            ' Intervals are set up only after the queue low date has been settled across all
            ' relations.
            InitializeMonitorIntervals()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ' The error is rethrown after being attached, unlike in StopMonitoringRelation.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXHandle)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

#End Region


#Region "SPIAlarm_Alarm"
    ''' <summary>
    ''' Fired when any of the alarms fires
    ''' </summary>
    Public Sub MELRADEXAlarm_Alarm(ByVal Timer As MELRADEXTimer, ByVal AlarmId As EnumTimerAlarms)
        Const RoutineName As String = "SPIAlarm_Alarm"

        Dim MELRADEXHandle As Integer
        Try
            MELRADEXHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName & " AlarmId=" & AlarmId.ToString)

            'Examine the individual alarm now
            Select Case AlarmId
                Case EnumTimerAlarms.AlarmIntervalEnds
                    ' The flag is set before signaling, so the woken worker already sees that an
                    ' interval check is needed.
                    NeedIntervalCheck = True
                    SignalWorkIsReady()

                Case Else
                    ' Every other alarm kind only wakes the worker. Exceptions are attached and
                    ' not rethrown, so nothing escapes from the timer callback.
                    SignalWorkIsReady()
            End Select
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXHandle)
        End Try
    End Sub


#End Region

End Class
