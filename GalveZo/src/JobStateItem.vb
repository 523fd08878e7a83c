' Holds the state of one file-IO job and, in a second small class, the progress of a single copy
' chunk. A JobStateItem is created with its internal JobId, and callers then fill in its identity,
' credential and throttling settings through properties; AllowAsync is derived from two of those
' settings. Disposing the item unwinds the job in a fixed order: it removes the job from the
' service list, stops its copy-block and file tasks, releases its FileIO items and throttle entry,
' and then clears the credential fields. Tracing pushes and pops a routine entry around the
' constructor and Dispose so the trace stack stays balanced even when they fail.
Imports DorleTra
Imports System.Security.Principal
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.Text

''' <summary>
''' Each job gets its own instance, and Dispose is how the job's tasks and resources across the
''' service get released.
''' </summary>
Friend Class JobStateItem
    Implements IDisposable
    Private Const ModuleName As String = "JobStateItem"

    'Internal FileIOService job-instance identifier.
    Private _JobId As Guid

    'External, customer-supplied, unique-per-job identifier.
    Private _JobKey As Guid

    ''' <summary>
    ''' Used as the log task id while Dispose runs, so its trace lines are grouped under the job.
    ''' </summary>
    Private _JobDisplayId As String

    ''' <summary>
    ''' When set, ToString appends it on its own line after the throttling values.
    ''' </summary>
    Private _CancelException As DorleTra.MELRADEXException

    ''' <summary>
    ''' A plain counter that callers must keep up to date; nothing in this class changes it.
    ''' </summary>
    Private _NumActiveFileIOClasses As Integer

    Private _TraceRequestReceived As Boolean

    ''' <summary>
    ''' Stamped with the UTC time at construction; later updates come only through the property
    ''' setter.
    ''' </summary>
    Private _LastJobReference As Date

    ''' <summary>
    ''' WinId and Reg1Reg2 are both cleared during Dispose.
    ''' </summary>
    Private _WinId As WindowsIdentity
    Private _Reg1Reg2 As String
    Private _UseWindowsCredential As Boolean

    ''' <summary>
    ''' Keys compare without regard to case, so "SeBackupPrivilege" and "sebackupprivilege" name the
    ''' same entry.
    ''' </summary>
    Public DesiredPrivileges As New Dictionary(Of String, MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges)(StringComparer.OrdinalIgnoreCase)

    Private _MaxNetLoad As Integer
    Private _PeakBandwidth As Integer      'max bytes/sec that this job should emit, zero means unlimited
    Private _MaxDataBlocksize As Integer
    Private _LongestPingDuration As Double
    Private _MinBytesPerMS As Double

    Friend ReadOnly Property JobId() As Guid
        Get
            Return _JobId
        End Get
    End Property

    Public Property JobKey() As Guid
        Get
            Return _JobKey
        End Get
        Set(ByVal value As Guid)
            _JobKey = value
        End Set
    End Property

    Public Property JobDisplayId() As String
        Get
            Return _JobDisplayId
        End Get
        Set(ByVal value As String)
            _JobDisplayId = value
        End Set
    End Property

    Public Property CancelException() As DorleTra.MELRADEXException
        Get
            Return _CancelException
        End Get
        Set(ByVal value As DorleTra.MELRADEXException)
            _CancelException = value
        End Set
    End Property

    Public Property NumActiveFileIOClasses() As Integer
        Get
            Return _NumActiveFileIOClasses
        End Get
        Set(ByVal value As Integer)
            _NumActiveFileIOClasses = value
        End Set
    End Property

    Public Property TraceRequestReceived() As Boolean
        Get
            Return _TraceRequestReceived
        End Get
        Set(ByVal value As Boolean)
            _TraceRequestReceived = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor records only the id and the creation time; every other setting is left at
    ''' its default until a caller assigns it.
    ''' </summary>
    Public Sub New(ByVal JobId As Guid)
        Dim savedRoutineNum As Integer
        Try
            ' The saved number is handed back to RoutinePop in Finally, so the trace stack is
            ' unwound even when construction throws.
            savedRoutineNum = cMELRADEX.MELRADEX_RoutinePush("JobStateItem.New JobId=" & JobId.ToString, MELRADEXLogClass.TracingDetailLevels.lvlCriticalErrorTracing)
            Me._JobId = JobId
            Me.LastJobReference = Date.UtcNow
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MaxActiveFileCopies={0:n0}", cFileIOService.MaxActiveFileCopies), True)

        Catch ex As Exception
            ' The error is attached for logging and then rethrown unchanged, so a failed
            ' construction still reaches the caller.
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(savedRoutineNum)
        End Try
    End Sub

    Friend Property LastJobReference() As DateTime
        Get
            Return _LastJobReference
        End Get
        Set(ByVal value As DateTime)
            _LastJobReference = value
        End Set
    End Property

    Public Property WinId() As WindowsIdentity
        Get
            Return _WinId
        End Get
        Set(ByVal value As WindowsIdentity)
            _WinId = value
        End Set
    End Property

    Public Property Reg1Reg2() As String
        Get
            Return _Reg1Reg2
        End Get
        Set(ByVal value As String)
            _Reg1Reg2 = value
        End Set
    End Property

    Public Property UseWindowsCredential() As Boolean
        Get
            Return _UseWindowsCredential
        End Get
        Set(ByVal value As Boolean)
            _UseWindowsCredential = value
        End Set
    End Property

    Public Property MaxNetLoad() As Integer
        Get
            Return _MaxNetLoad
        End Get
        Set(ByVal value As Integer)
            _MaxNetLoad = value
        End Set
    End Property

    Public Property PeakBandwidth() As Integer
        Get
            Return _PeakBandwidth
        End Get
        Set(ByVal value As Integer)
            _PeakBandwidth = value
        End Set
    End Property

    ''' <summary>
    ''' Asynchronous work is allowed only with no bandwidth cap and full net load: PeakBandwidth 0
    ''' with MaxNetLoad 100 gives True, while PeakBandwidth 0 with MaxNetLoad 80 gives False.
    ''' </summary>
    Public ReadOnly Property AllowAsync As Boolean
        Get
            Return (Me.PeakBandwidth = 0 AndAlso Me.MaxNetLoad = 100)   '0 means no throttling
        End Get
    End Property

    Public Property MaxDataBlocksize() As Integer
        Get
            Return _MaxDataBlocksize
        End Get
        Set(ByVal value As Integer)
            _MaxDataBlocksize = value
        End Set
    End Property

    Public Property LongestPingDuration() As Double
        Get
            Return _LongestPingDuration
        End Get
        Set(ByVal value As Double)
            _LongestPingDuration = value
        End Set
    End Property

    Public Property MinBytesPerMS() As Double
        Get
            Return _MinBytesPerMS
        End Get
        Set(ByVal value As Double)
            _MinBytesPerMS = value
        End Set
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeat Dispose calls no-ops after the first one.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Cleanup runs only on an explicit Dispose; with disposing False only the flag is set.
            If disposing Then
                ' The caller's log task id is saved here so Finally can restore it after this
                ' job's id has been used.
                Dim saveLogTaskId As String = cMELRADEX.LogTaskId
                Dim savedRoutineNum As Integer
                Try
                    cMELRADEX.LogTaskId = Me.JobDisplayId
                    savedRoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & _
                            String.Format(".Dispose JobId={0}, JobDisplayId={1}", Me.JobId.ToString, Me.JobDisplayId), MELRADEXLogClass.TracingDetailLevels.lvlCriticalErrorTracing)
                    ' Logs the calling stack so it is possible to trace who ended the job.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Dispose called from: " & Environment.StackTrace, True)

                    ' The job is removed from the service list before its tasks are stopped, and
                    ' the FileIO items are released after both kinds of task are terminated.
                    cFileIOService.DropJobStateFromList(Me.JobId)
                    cFileIOService.TerminateCopyBlockTasksForJob(Me)
                    cFileIOService.TerminateFileTasksForJob(Me)
                    FileIOItem.ReleaseFileIOForJob(Me)

                    Dim JobStatistics = MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.StatisticsForJob(Me.JobId, cMELRADEX)
                    ' The throttle entry is released only after the job's statistics have been
                    ' read.
                    MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.ReleaseJob(Me.JobId, cMELRADEX)

                    Me.WinId = Nothing
                    Reg1Reg2 = ""

                Catch ex As Exception
                    ' Failures are reported but not rethrown, so Dispose always completes and
                    ' still marks the item disposed.
                    MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)

                Finally
                    cMELRADEX.MELRADEX_RoutinePop(savedRoutineNum)
                    ' Closes the log task for this job, then puts back the task id that was saved
                    ' on entry.
                    cMELRADEX.LogTaskIdClose(Me.JobDisplayId)
                    cMELRADEX.LogTaskId = saveLogTaskId
                End Try
            End If
        End If
        ' Set outside both checks, so a finalizer-style call with disposing False also marks the
        ' item disposed.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Explicit disposal has already done the cleanup, so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Builds a four-line summary of ids, counters, credential flag, throttling values and ping
    ''' statistics, plus a fifth line when a cancel exception is present.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim S As New StringBuilder(2048)

        S.AppendFormat("JobStateItem JobId={0}", Me.JobId)
        S.AppendFormat(", JobDisplayId={0}", Me.JobDisplayId)
        S.Append(Environment.NewLine)
        S.AppendFormat("JobKey={0}", Me.JobKey)
        S.AppendFormat(", NumActiveFileIOClasses={0:n0}", Me.NumActiveFileIOClasses)
        S.AppendFormat(", TraceRequestReceived={0}", Me.TraceRequestReceived)
        S.Append(Environment.NewLine)
        S.AppendFormat("UseWindowsCredential={0}", Me.UseWindowsCredential)
        S.AppendFormat(", MaxNetLoad={0}", Me.MaxNetLoad)
        ' Printed with group separators and a "K" suffix.
        S.AppendFormat(", PeakBandwidth={0:n0}K", Me.PeakBandwidth)
        S.AppendFormat(", MaxDataBlocksize={0:n0}", Me.MaxDataBlocksize)
        S.Append(Environment.NewLine)
        S.AppendFormat("LongestPingDuration={0:n2}", Me.LongestPingDuration)
        S.AppendFormat(", MinBytesPerMS={0:n0}", Me.MinBytesPerMS)
        If Not Me.CancelException Is Nothing Then
            S.Append(Environment.NewLine)
            S.Append("CancelException: ")
            S.Append(CancelException.ToString)
        End If

        Return S.ToString
    End Function
End Class

''' <summary>
''' Holds the read position, the remaining byte count, the buffers and the compressor for one file
''' chunk while it is being copied.
''' </summary>
Friend Class NeedCopyState
    Private _FileOffset As Long         'Where we'll be reading the next chunk from the file when processing this file chunk
    Private _BytesRemaining As Long     'Number of file bytes we have not read during processing of this file chunk
    ''' <summary>
    ''' The read buffer and the compressed buffer are kept as two separate fields, so the raw chunk
    ''' and its compressed form are stored side by side.
    ''' </summary>
    Private _ReadBuffer As ZendaTec.FileBuffer
    Private _CompressedBuffer As ZendaTec.FileBuffer
    Private _CompressClass As MELRADEXCompress

    Public Property FileOffset As Long
        Get
            Return _FileOffset
        End Get
        Set(value As Long)
            _FileOffset = value
        End Set
    End Property

    Public Property BytesRemaining As Long
        Get
            Return _BytesRemaining
        End Get
        Set(value As Long)
            _BytesRemaining = value
        End Set
    End Property

    Public Property ReadBuffer As ZendaTec.FileBuffer
        Get
            Return _ReadBuffer
        End Get
        Set(value As ZendaTec.FileBuffer)
            _ReadBuffer = value
        End Set
    End Property

    Public Property CompressedBuffer As ZendaTec.FileBuffer
        Get
            Return _CompressedBuffer
        End Get
        Set(value As ZendaTec.FileBuffer)
            _CompressedBuffer = value
        End Set
    End Property

    Public Property CompressClass As MELRADEXCompress
        Get
            Return _CompressClass
        End Get
        Set(value As MELRADEXCompress)
            _CompressClass = value
        End Set
    End Property
End Class
