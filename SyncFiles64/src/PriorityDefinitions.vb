' Loads the priority definition rows from the database into an in-memory array and serves each
' row's settings by index. Initialize must run before any lookup. It holds the shared table lock
' while it fills the table, copies every row into slots 1 to N with some values raised to
' minimums, and then builds slot 0 as the default entry. IdToIndex and NameToIndex turn an id or a
' name into an index, and return 0 when nothing matches. Callers that get 0 therefore read the
' default entry through the indexed properties.
Option Explicit On
Option Strict On

Imports System.Threading
Imports SyncDBLib.DBTables
Friend Class PriorityDefinitions

    Private Const ModuleName As String = "PriorityDefinitions"

    ''' <summary>
    ''' Slot 0 holds the default and slots 1 to N hold the rows in table order. The array stays
    ''' Nothing until Initialize runs, so any earlier lookup throws.
    ''' </summary>
    Private m_PriorityDefs() As TPriorityDefs

    ''' <summary>
    ''' As the default property, an instance can be indexed directly, as in Defs(i), to get the text
    ''' summary of that entry.
    ''' </summary>
    Default Friend ReadOnly Property Display(Index As Integer) As String
        Get
            Return m_PriorityDefs(Index).ToString
        End Get
    End Property

    ''' <summary>
    ''' Holds the copied settings of one priority row in public fields. Entry 0 may be the same
    ''' object as one of the row entries.
    ''' </summary>
    Private Class TPriorityDefs

        Public PriorityID As Integer
        Public PriorityName As String
        Public MaxNetLoad As Byte
        Public EventDelay As Double
        Public TaskPriority As System.Threading.ThreadPriority
        Public NumThreads As Integer
        Public UseQOS As Boolean
        Public DelayVariation As Integer
        Public Latency As Integer
        Public MaxSduSize As Integer
        Public MinPolicedSize As Integer
        Public PeakBandwidth As Integer
        Public ServiceType As Integer
        Public TokenRate As Integer
        Public TokenBucketSize As Integer
        Public AlterDate As Date
        Public AlterUser As String
        Public Flags As Integer

        ''' <summary>
        ''' Builds a two-line summary of only some of the fields, and shows MaxSduSize under the
        ''' label Blocksize.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("TPriorityDefs PriorityID={0}, PriorityName={1}, MaxNetLoad={2}, EventDelay={3}secs, TaskPriority={4}", PriorityID, PriorityName, MaxNetLoad, EventDelay, TaskPriority.ToString) & vbCrLf &
                   String.Format("NumThreads={0}, PeakBandwidth={1}, Blocksize={2}", NumThreads, PeakBandwidth, MaxSduSize)
        End Function
    End Class


    Friend Sub Initialize()
        Dim Index As Integer
        Dim Routine As Integer
        Dim DefaultId As Integer

        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Initialize")
            ' Waits on the shared table mutex before the shared PriorityDefinitions table is
            ' reinitialised and filled. The Finally block releases it.
            cSyncCommon.LockTables.WaitOne()

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions)
            DefaultId = cSyncDBAccess.ControlValueGet("DefaultPriorityId", 0)

            ' The upper bound equals the row count, so there is one extra slot for the default.
            ' For example, 3 rows give indices 0 to 3, with row k at index k.
            ReDim m_PriorityDefs(cSyncDBAccess.Tables.PriorityDefinitions.Rows.Count)
            For Each Row As PriorityDefinitionsRow In cSyncDBAccess.Tables.PriorityDefinitions.Rows
                ' Index is incremented before it is used, so the first row lands at 1 and slot 0
                ' stays free.
                Index += 1
                m_PriorityDefs(Index) = New TPriorityDefs
                With m_PriorityDefs(Index)
                    .PriorityID = Row.PriorityId
                    .PriorityName = Row.PriorityName
                    .MaxNetLoad = Row.MaxNetLoad
                    ' A stored MaxNetLoad of 0 is treated as 100.
                    If (.MaxNetLoad = 0) Then
                        .MaxNetLoad = 100
                    End If

                    .EventDelay = Row.EventDelay
                    ' Delays below one second are raised to 1. For example, 0.5 becomes 1 and 0
                    ' becomes 1.
                    If (.EventDelay < 1) Then
                        .EventDelay = 1
                    End If

                    ' Casts the stored integer to ThreadPriority without checking its range.
                    .TaskPriority = CType(Row.TaskPriority, ThreadPriority)
                    .NumThreads = Row.NumThreads

                    .UseQOS = Row.UseQOS
                    .DelayVariation = Row.DelayVariation
                    .Latency = Row.Latency
                    .MaxSduSize = Row.MaxSduSize
                    .MinPolicedSize = Row.MinPolicedSize
                    .PeakBandwidth = Row.PeakBandwidth
                    .ServiceType = Row.ServiceType
                    .TokenRate = Row.TokenRate
                    .TokenBucketSize = Row.TokenBucketSize

                    .AlterDate = Row.AlterDate
                    .AlterUser = Row.AlterUser
                    .Flags = Row.Flags
                End With
            Next

            '  Note that Priority entry 0 is used for default and overrides
            m_PriorityDefs(0) = New TPriorityDefs
            ' Built-in defaults, used when no row has DefaultId. Fields not set here keep their
            ' zero, False or Nothing values, so QoS is off.
            With m_PriorityDefs(0)
                .PriorityID = 0
                .PriorityName = MELRADEX_Msg(7)
                .MaxNetLoad = 100
                .MaxSduSize = 0
                .PeakBandwidth = 0
                .EventDelay = 5
                .TaskPriority = ThreadPriority.Normal
                .NumThreads = 4
                .Flags = 0
            End With
            '  Copy default into the defined default entry
            Index = IdToIndex(DefaultId)
            ' When a row matches, slot 0 points to that same row object and replaces the built-in
            ' defaults. When nothing matches, IdToIndex returns 0 and the built-in entry stays.
            If (Index > 0) AndAlso (Index <= UBound(m_PriorityDefs)) Then m_PriorityDefs(0) = m_PriorityDefs(Index)

        Catch Ex As Exception
            ' Errors are reported and then rethrown, so the caller learns that the load did not
            ' complete.
            AssertDebugNotify(Ex)
            ' Rethrows with the original stack trace after the notification.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
            ' Runs on success and on failure, so the mutex is always released after a completed
            ' wait.
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    Public Function IdToIndex(PriorityID As Integer) As Integer
        Dim Index As Integer

        ' The search starts at 1 so the default slot is never matched by id. With duplicate ids,
        ' the first row in table order wins.
        For Index = 1 To UBound(m_PriorityDefs)
            If (m_PriorityDefs(Index).PriorityID = PriorityID) Then Return Index
        Next

        ' 0 means not found, and it is also the index of the default entry. Callers therefore fall
        ' back to the defaults instead of getting an error.
        Return 0
    End Function
    Public Function NameToIndex(Name As String) As Integer
        Dim Index As Integer

        For Index = 1 To UBound(m_PriorityDefs)
            ' CompareMethod.Text makes the match case-insensitive, so "high" finds a row named
            ' "High". The first match wins.
            If (StrComp(m_PriorityDefs(Index).PriorityName, Name, CompareMethod.Text) = 0) Then Return Index
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Each indexed property below reads one field of the chosen slot. Valid indices run from 0 to
    ''' the row count, and any other index throws IndexOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property Id(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).PriorityID
            Return Result
        End Get
    End Property
    Public ReadOnly Property Name(Index As Integer) As String
        Get
            Return m_PriorityDefs(Index).PriorityName
        End Get
    End Property
    ''' <summary>
    ''' The value is never 0 after Initialize, because 0 was replaced by 100.
    ''' </summary>
    Public ReadOnly Property MaxNetLoad(Index As Integer) As Byte
        Get
            Dim Result = m_PriorityDefs(Index).MaxNetLoad
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' The value is at least 1 for rows loaded from the table, and 5 for the built-in default.
    ''' </summary>
    Public ReadOnly Property EventDelay(Index As Integer) As Double
        Get
            Dim Result = m_PriorityDefs(Index).EventDelay
            Return Result
        End Get
    End Property
    Public ReadOnly Property TaskPriority(Index As Integer) As System.Threading.ThreadPriority
        Get
            Dim Result = m_PriorityDefs(Index).TaskPriority
            Return Result
        End Get
    End Property
    Public ReadOnly Property NumThreads(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).NumThreads
            Return Result
        End Get
    End Property
    Public ReadOnly Property Flags(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).Flags
            Return Result
        End Get
    End Property

    Public ReadOnly Property UseQOS(Index As Integer) As Boolean
        Get
            Dim Result = m_PriorityDefs(Index).UseQOS
            Return Result
        End Get
    End Property
    Public ReadOnly Property DelayVariation(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).DelayVariation
            Return Result
        End Get
    End Property
    Public ReadOnly Property Latency(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).Latency
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' This is the value that ToString reports as Blocksize. The built-in default sets it to 0.
    ''' </summary>
    Public ReadOnly Property MaxSduSize(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).MaxSduSize
            Return Result
        End Get
    End Property
    Public ReadOnly Property MinPolicedSize(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).MinPolicedSize
            Return Result
        End Get
    End Property
    Public ReadOnly Property PeakBandwidth(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).PeakBandwidth
            Return Result
        End Get
    End Property
    Public ReadOnly Property ServiceType(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).ServiceType
            Return Result
        End Get
    End Property
    Public ReadOnly Property TokenRate(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).TokenRate
            Return Result
        End Get
    End Property
    Public ReadOnly Property TokenBucketSize(Index As Integer) As Integer
        Get
            Dim Result = m_PriorityDefs(Index).TokenBucketSize
            Return Result
        End Get
    End Property

End Class
