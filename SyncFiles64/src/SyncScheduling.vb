' Turns schedule rows into in-memory schedule and interval structures and works out when each
' schedule next runs. LoadMonitorIntervals reads the interval rows for one schedule into a 1-based
' TInterval array while holding the shared LockTables mutex. LoadTSchedList unpacks a
' SchedulesRow's digit strings into TSchedList flag arrays. GetNextExecutionDateAndTime then uses
' GetNextExecutionDate to find the next qualifying day, adds the time of day, and writes
' NextExecution and NextSchedExec back onto the same SchedulesRow. LoadTSchedList must run first,
' because it calls Initialize to size the arrays that the date search indexes.
Imports MELRADEXWPFLib
Imports ZendaTec
Imports DorleTra.MELRADEXCommon
Imports MELRADEXDBLib4
Imports MELRADEXEnumLib.MFTEnums
Imports SyncCommonLib
Imports SyncDBLib.DBTables

Module SyncScheduling
    Private Const ModuleName As String = "SyncScheduling"

    Public Enum JobMissedOptions
        Resched = 0
        Run = 1
        RunIfInRange = 2

    End Enum
    ''' <summary>
    ''' One time window for a schedule; StartTime and EndTime are seconds after midnight and
    ''' Weekdays holds 0/1 flags.
    ''' </summary>
    Public Class TInterval
        Public IntervalId As Int32 = -1
        Public PriorityID As Int32
        Public ScheduleId As Int32
        ''' <summary>
        ''' Declared as 0 to 8, but only elements 1 to 8 are filled and printed.
        ''' </summary>
        Public Weekdays(8) As Int32
        Public StartTime As Double
        Public EndTime As Double
        Public FilterFileSize As Int64
        Public Deleted As Boolean
        Public Flags As Integer
        ''' <summary>
        ''' The Weekdays array is copied into the new item's own array, so changing one copy's flags
        ''' leaves the other unchanged.
        ''' </summary>
        Public Function Copy() As TInterval
            Dim Item As New TInterval
            With Item
                .Deleted = Deleted
                .EndTime = EndTime
                .FilterFileSize = FilterFileSize
                .Flags = Flags
                .IntervalId = IntervalId
                .PriorityID = PriorityID
                .ScheduleId = ScheduleId
                .StartTime = StartTime
                System.Array.Copy(Weekdays, .Weekdays, Weekdays.Length)

            End With
            Return Item

        End Function
        ''' <summary>
        ''' Weekdays are written as one run of digits, for example "11111110", before the other
        ''' fields.
        ''' </summary>
        Public Overrides Function ToString() As String

            Dim SB As New Text.StringBuilder(16)
            For I = 1 To UBound(Weekdays)
                SB.Append(Weekdays(I).ToString)

            Next
            Return String.Format("TInterval IntervalId={0}, PriorityID={1}, ScheduleId={2}, Weekdays={3}, StartTime={4}, EndTime={5}, FilterFileSize={6}, Deleted={7}, Flags={8}",
                                 IntervalId,
                                 PriorityID,
                                 ScheduleId,
                                 SB,
                                 StartTime,
                                 EndTime,
                                 FilterFileSize,
                                 Deleted,
                                 Flags.ToString)

        End Function
    End Class
    ''' <summary>
    ''' Day filters for a schedule. Each array is 1-based and index 0 is unused. Days(32) means the
    ''' last day of the month and Weeks(5) means the last seven days of the month. A SchedBy flag is
    ''' only true when that filter leaves out at least one period.
    ''' </summary>
    Public Structure TSchedList
        Public SchedulesRow As SchedulesRow
        Public IntervalCount As Int32
        Public BaseDate As Date
        Public BaseTime As Double
        Public SchedByWeekday As Boolean
        Public SchedByDay As Boolean
        Public SchedByWeek As Boolean
        Public SchedByMonth As Boolean
        <VBFixedArray(7)> Public Weekdays() As Byte
        <VBFixedArray(32)> Public Days() As Byte
        <VBFixedArray(5)> Public Weeks() As Byte
        <VBFixedArray(12)> Public Months() As Byte
        ''' <summary>
        ''' The arrays are Nothing until this runs, so it must be called before any index or
        ''' Array.Copy; Copy and LoadTSchedList both call it.
        ''' </summary>
        Public Sub Initialize()
            ReDim Weekdays(7)
            ReDim Days(32)
            ReDim Weeks(5)
            ReDim Months(12)

        End Sub
        ''' <summary>
        ''' The arrays are copied element by element, but SchedulesRow is the same row reference, so
        ''' row edits made through the copy affect the original.
        ''' </summary>
        Public Function Copy() As TSchedList
            Dim tmp As New TSchedList
            tmp.Initialize()
            tmp.BaseDate = BaseDate
            tmp.BaseTime = BaseTime
            System.Array.Copy(Days, tmp.Days, Days.Length)
            tmp.IntervalCount = IntervalCount
            System.Array.Copy(Months, tmp.Months, Months.Length)
            tmp.SchedByDay = SchedByDay
            tmp.SchedByMonth = SchedByMonth
            tmp.SchedByWeek = SchedByWeek
            tmp.SchedByWeekday = SchedByWeekday
            tmp.SchedulesRow = SchedulesRow
            System.Array.Copy(Weekdays, tmp.Weekdays, Weekdays.Length)
            System.Array.Copy(Weeks, tmp.Weeks, Weeks.Length)
            Return tmp

        End Function
    End Structure
    ''' <summary>
    ''' Returns the number of intervals found. IntervalArray holds them at indices 1 to that count,
    ''' with a blank TInterval at index 0.
    ''' </summary>
    Public Function LoadMonitorIntervals(MonitorId As Int32,
                                         ByRef IntervalArray() As TInterval) As Int32

        Dim Index As Int32
        Dim NewDBConnectionMade As Boolean
        Dim MonitorIntervals As MonitorIntervalsRow()

        Dim ThisRtn As Integer
        Try
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LoadMonitorIntervals", -2)
            ' Held until the Finally block, so the table fill, Select and array build are never
            ' interleaved with other holders of LockTables.
            cSyncCommon.LockTables.WaitOne()

            With cSyncDBAccess
                ' The table is only filled from the database when it is empty; later calls read
                ' the rows already cached.
                If .Tables.MonitorIntervals.Rows.Count = 0 Then
                    If .daSQLMonitorIntervals Is Nothing AndAlso .daSQLMonitorIntervals Is Nothing Then
                        .DataAdapterInit(.Tables.MonitorIntervals, False, False, "")
                        ' Records that the adapter was set up here, so Finally frees it again
                        ' after the fill.
                        NewDBConnectionMade = True

                    End If

                    .DataAdapterFill(.Tables.MonitorIntervals, False, 0)
                End If
                MonitorIntervals = DirectCast(.Tables.MonitorIntervals.Select("ScheduleId=" & MonitorId.ToString), MonitorIntervalsRow())
                ' Three matching rows give an array of four elements, 0 to 3, with 1 to 3 filled
                ' below. No rows give a single empty element and a return value of 0.
                ReDim IntervalArray(CInt(MonitorIntervals.Length))
                For I = 0 To UBound(IntervalArray)
                    IntervalArray(I) = New TInterval

                Next
                Index = 0
                For Each MonitorInterval As MonitorIntervalsRow In MonitorIntervals
                    Index += 1
                    LoadTInterval(MonitorInterval, IntervalArray(Index))

                Next
                'UBound Returns last Index
                Return Index

            End With


        Catch ex As Exception
            ' Rethrown unchanged, but Finally still frees the adapter, pops the routine and
            ' releases the mutex.
            Throw

        Finally
            If NewDBConnectionMade Then cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.MonitorIntervals)
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
            cSyncCommon.LockTables.ReleaseMutex()

        End Try

    End Function
    ''' <summary>
    ''' Copies one interval row into an existing TInterval, which the caller must already have
    ''' created.
    ''' </summary>
    Private Sub LoadTInterval(IntervalRow As MonitorIntervalsRow,
                              ByVal Interval As TInterval)

        Dim Temp As String
        Dim Wkd As Int32

        Try
            With Interval
                .ScheduleId = IntervalRow.ScheduleId
                .StartTime = IntervalRow.StartTime
                .EndTime = IntervalRow.EndTime
                ' An end time of 0 is treated as the end of the day, 86400 seconds.
                If .EndTime = 0 Then .EndTime = 86400

                .PriorityID = IntervalRow.PriorityId
                .FilterFileSize = Convert.ToInt64(IntervalRow.FilterFileSize)
                .IntervalId = IntervalRow.IntervalId
                .Flags = IntervalRow.Flags
                .Deleted = False

                Temp = IntervalRow.Weekdays
                ' A weekday string with no '1' would block every day, so it is replaced by all
                ' eight days enabled.
                If InStr(Temp, "1") = 0 Then
                    Temp = "11111111"

                End If
                ' Character n of the string becomes Weekdays(n), so "10000001" sets only elements
                ' 1 and 8.
                For Wkd = 1 To 8
                    .Weekdays(Wkd) = CInt(Mid(Temp, Wkd, 1))

                Next
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(.ToString & ControlChars.NewLine &
                                                                       JobSet.PriorityDefs(PriorityIdx), True, True)

            End With

        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Works out the next run date and time for a loaded schedule and stores it on its
    ''' SchedulesRow. The flow restarts at NextDay each time a candidate falls after the repeat
    ''' window or before now.
    ''' </summary>
    Public Sub GetNextExecutionDateAndTime(ByRef Schedule As TSchedList)
    Dim ExecInSeconds As Date

        Dim TDay As Int32
        Dim ThisRtn As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetNextExecutionDateAndTime", -2)
        ' A base date in the past restarts from today at the schedule's RunTime. The next line
        ' then cuts BaseTime down to whole minutes, for example 3645 s becomes 3600 s.
        If Schedule.BaseDate < Today Then

            Schedule.BaseDate = Today
            Schedule.BaseTime = Schedule.SchedulesRow.RunTime

        End If
        'Adjust BasTime to previous minute so if RuntTime is 00:00 and BaseTime is 00:45
        'then new RunTime is set to 01:00
        Schedule.BaseTime = Fix(Schedule.BaseTime / 60) * 60

        'If stop time is less than start time then we might hae to bump back a day
        If Schedule.SchedulesRow.Repeat Then
            'Every n Minutes

            If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime Then
                'For end time earlier than start time, if last run before midnight bump back
                'a day
                If Schedule.BaseTime < Schedule.SchedulesRow.RepeatUntil Then
                    ' The window crosses midnight and the base time falls in its after-midnight
                    ' part, so the run belongs to yesterday's window. TDay=1 adds that day back to
                    ' NextExecution later.
                    Schedule.BaseDate = Schedule.BaseDate.AddDays(-1)
                    TDay = 1

                ElseIf Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                    ' Before the window starts, the time moves up to RunTime.
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime

                End If
            Else
                If Schedule.BaseTime < Schedule.SchedulesRow.RunTime Then
                    Schedule.BaseTime = Schedule.SchedulesRow.RunTime

                End If
            End If
        Else
            ' A single daily run whose time has already passed today moves to tomorrow.
            If Schedule.BaseTime < Now.TimeOfDay.TotalSeconds And Schedule.BaseDate = Today Then
                Schedule.BaseDate = Schedule.BaseDate.AddDays(1)

            End If
        End If
' Loop target: each jump here brings a new BaseDate and BaseTime.
NextDay:
        Schedule.SchedulesRow.NextExecution = GetNextExecutionDate(Schedule)
        ' If the filters pushed the date past BaseDate, the run happens at RunTime on that later
        ' day instead of at the carried-over time.
        If Schedule.SchedulesRow.NextExecution <> Schedule.BaseDate Then
            Schedule.BaseTime = Schedule.SchedulesRow.RunTime

        End If
        Schedule.BaseDate = Schedule.SchedulesRow.NextExecution.Date
        ' TDay is applied once and then cleared, so later passes through NextDay do not add the
        ' extra day again.
        Schedule.SchedulesRow.NextExecution = Schedule.SchedulesRow.NextExecution.AddDays(TDay)
        TDay = 0
        ' The round trip through the "g" format drops the seconds, for example 08:15:30 becomes
        ' 08:15.
        Schedule.SchedulesRow.NextExecution = CDate(Schedule.SchedulesRow.NextExecution.AddSeconds(Schedule.BaseTime).ToString("g"))

        ' Dates on or before 1900-01-02 mean no termination date is set.
        If Schedule.SchedulesRow.Terminate > New Date(1900, 1, 1).AddDays(1) Then
            If CBool(Schedule.SchedulesRow.Flags And ScheduleFlags.SchedNeverDisable) = False AndAlso
                    Schedule.SchedulesRow.Terminate <= Schedule.BaseDate Then

                Schedule.SchedulesRow.Repeat = False
                Schedule.SchedulesRow.SchedInterval = 0
                Schedule.SchedulesRow.Status = "H"
                Schedule.SchedulesRow.Terminate = New Date(1900, 1, 1)
                cMELRADEX.cMELRADEXLog.InsertMsg($"Schedule Status set to {Schedule.SchedulesRow.Status} for {Schedule.SchedulesRow.ScheduleName}.", True, True)
                cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.SyncFilesSystemEvent, MELRADEX_Msg(SnycMessageCodes.SchedTerminate, Schedule.SchedulesRow.ScheduleName),
                                     New Date(1900, 1, 1), "", False, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "", CType(0, AlertFilter_FilterTypes))
                ' A terminated schedule skips the repeat checks but still saves NextSchedExec.
                GoTo GetOut

            End If
        End If
        ' Repeat handling only applies when RepeatInterval is nonzero.
        If Schedule.SchedulesRow.Repeat > 0 AndAlso Schedule.SchedulesRow.RepeatInterval Then
            ExecInSeconds = Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RepeatUntil)
            ' For windows that cross midnight, or when RepeatUntil is 0, the window ends on the
            ' next day.
            If Schedule.SchedulesRow.RepeatUntil < Schedule.SchedulesRow.RunTime OrElse
                    Schedule.SchedulesRow.RepeatUntil = 0 Then

                ExecInSeconds = ExecInSeconds.AddDays(1)

            End If
            ' Example: RunTime 08:00, RepeatInterval 900 and RepeatUntil 17:00 with the time now
            ' 10:07 step 08:15, 08:30 and so on, stopping at 10:15. At 17:05 the step reaches
            ' 17:00, which is not before the window end, so the search moves to the next day.
            If Schedule.SchedulesRow.Repeat = 1 Then
                'Repeat by minutes
                Schedule.SchedulesRow.NextExecution = CDate(Schedule.BaseDate.AddSeconds(Schedule.SchedulesRow.RunTime).ToString("g"))
                Do While Schedule.SchedulesRow.NextExecution < Now
                    Schedule.SchedulesRow.NextExecution = CDate(Schedule.SchedulesRow.NextExecution.AddSeconds(Schedule.SchedulesRow.RepeatInterval).ToString("g"))
                    If Schedule.SchedulesRow.NextExecution >= ExecInSeconds Then
                        Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                        Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                        GoTo NextDay

                    End If
                Loop
            Else
                'Repeat by seconds
                Do While Schedule.SchedulesRow.NextExecution < ExecInSeconds
                    ' This loop body runs at most once: a time before the window end is kept, and
                    ' otherwise the search moves on to the next day.
                    GoTo GetOut

                Loop
                Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
                Schedule.BaseTime = Schedule.SchedulesRow.RunTime
                GoTo NextDay
            End If

        ElseIf Schedule.SchedulesRow.SchedInterval AndAlso Schedule.SchedulesRow.NextExecution < Now Then
            ' A filtered schedule whose computed time has already passed tries the following day.
            Schedule.BaseDate = Schedule.BaseDate.AddDays(1)
            Schedule.BaseTime = Schedule.SchedulesRow.RunTime
            GoTo NextDay

        End If
' Every path ends here: NextSchedExec takes the final NextExecution and the routine pushed at
' entry is popped.
GetOut:
        Schedule.SchedulesRow.NextSchedExec = Schedule.SchedulesRow.NextExecution
        MELRADEXDBLib4.MELRADEXAdoNet.VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.Schedules, Schedule.SchedulesRow)
        cMELRADEX.MELRADEX_RoutinePop(ThisRtn)

    End Sub
    ''' <summary>
    ''' Steps forward one day at a time from BaseDate until a date passes every active filter, then
    ''' returns that date at midnight.
    ''' </summary>
    Public Function GetNextExecutionDate(ByRef Schedule As TSchedList) As Date

        Dim NewDate As Date
        Dim TDate As Date
        Dim Week As Int32

        Dim ThisRtn As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetNextExecutionDate", -2)

        NewDate = Schedule.BaseDate.Date
        Do
            If Schedule.SchedByWeekday Then
                ' Weekday uses Sunday as 1 by default, matching the 1-to-7 layout that
                ' LoadTSchedList fills.
                If Schedule.Weekdays(Microsoft.VisualBasic.Weekday(NewDate)) = 0 Then GoTo NextDay
            End If
            If Schedule.SchedByDay Then
                ' A day not flagged still qualifies when Days(32) is set and tomorrow is in
                ' another month, which is the last day of the month.
                If Schedule.Days(NewDate.Day) = 0 AndAlso
                        (Schedule.Days(32) = 0 OrElse Month(NewDate.AddDays(1)) = Month(NewDate)) Then
                    GoTo NextDay

                End If
            End If
            If Schedule.SchedByWeek Then
                ' Days 1 to 7 give week 1 and days 29 to 31 give week 5. A day also qualifies when
                ' Weeks(5) is set and seven days later falls in the next month, for example the
                ' 25th of a 31-day month.
                Week = ((NewDate.Day - 1) \ 7) + 1
                If Schedule.Weeks(Week) = 0 AndAlso
                        (Schedule.Weeks(5) = 0 OrElse Month(NewDate.AddDays(7)) = Month(NewDate)) Then
                    GoTo NextDay

                End If
            End If

            If Schedule.SchedByMonth Then
                ' Month filter: the date's month must be flagged in Months(1 to 12).
                If Schedule.Months(Month(NewDate)) = 0 Then GoTo NextDay

            End If
            Exit Do

NextDay:
            NewDate = NewDate.AddDays(1)
        Loop
        TDate = NewDate
        cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        Return TDate

    End Function
    ''' <summary>
    ''' Unpacks the row's digit strings into Schedule's 1-based arrays and takes BaseDate and
    ''' BaseTime from NextExecution.
    ''' </summary>
    Public Sub LoadTSchedList(ByRef ScheduleItem As SchedulesRow,
                              ByRef Schedule As TSchedList)
        Dim Temp As String
        Dim Period As Int32
        Dim TDate As Date

        Try
            Schedule.Initialize()
            Schedule.SchedulesRow = ScheduleItem
            With ScheduleItem
                TDate = CDate(.NextExecution)
                ' NextExecution values on or before 1900-01-01 are treated as unset, so the search
                ' starts from today at midnight.
                If CDate(.NextExecution).Date <= New Date(1900, 1, 1) Then TDate = Today
                Schedule.BaseDate = TDate.Date
                Schedule.BaseTime = TDate.TimeOfDay.TotalSeconds


                Temp = .Weekdays
                ' When SchedInterval is 0, or no period is flagged, all periods are enabled, which
                ' turns that filter off.
                If .SchedInterval = 0 OrElse InStr(Temp, "1") = 0 Then
                    Temp = "1111111"
                End If
                ' The filter only applies when some weekday is left out; "1111111" gives
                ' SchedByWeekday False.
                Schedule.SchedByWeekday = (InStr(Temp, "0") <> 0)
                For Period = 1 To 7
                    Schedule.Weekdays(Period) = CByte(Mid(Temp, Period, 1))
                Next

                Temp = .Weeks
                If .SchedInterval = 0 OrElse InStr(Temp, "1") = 0 Then
                    Temp = "11111"

                End If
                Schedule.SchedByWeek = (InStr(Temp, "0") <> 0)
                For Period = 1 To 5
                    Schedule.Weeks(Period) = CByte(Mid(Temp, Period, 1))

                Next

                Temp = .Days
                If .SchedInterval = 0 OrElse InStr(Temp, "1") = 0 Then
                    Temp = New String("1"c, 32)

                End If
                Schedule.SchedByDay = (InStr(Temp, "0") <> 0)
                For Period = 1 To 32
                    Schedule.Days(Period) = CByte(Mid(Temp, Period, 1))

                Next

                Temp = .Months
                If .SchedInterval = 0 Or InStr(Temp, "1") = 0 Then
                    Temp = New String("1"c, 12)

                End If
                Schedule.SchedByMonth = (InStr(Temp, "0") <> 0)
                For Period = 1 To 12
                    Schedule.Months(Period) = CByte(Mid(Temp, Period, 1))

                Next
            End With

        Catch ex As Exception
            ' Errors are reported through AssertDebugNotify rather than rethrown, so the caller
            ' may receive a partly filled Schedule.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)

        End Try

    End Sub
End Module
