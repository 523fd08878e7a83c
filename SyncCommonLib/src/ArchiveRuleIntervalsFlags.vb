Partial Public Class SyncCommon
    ''' <summary>Seconds in one day, the unit of archive retention.</summary>
    Public Const SecondsPerDay As Double = 86400

    ''' <summary>Bits of ArchiveRuleIntervals.Flags: the unit of a retention interval.</summary>
    <Flags>
    Public Enum ArchiveRuleIntervalsFlags
        IntervalDays = &H1
        IntervalWeeks = &H2
        IntervalMonths = &H4
        IntervalYears = &H8
        PER_DAY = IntervalDays
        PER_WEEK = IntervalWeeks
        PER_MONTH = IntervalMonths
        PER_YEAR = IntervalYears
    End Enum
End Class
