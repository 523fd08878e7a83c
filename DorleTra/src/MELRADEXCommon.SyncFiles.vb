Partial Public Class MELRADEXCommon
    ''' <summary>Trace levels of a routine entered with <see cref="MELRADEX_RoutinePush"/>.</summary>
    Public Enum MELRADEXTraceControl
        Normal = -2
    End Enum

    ''' <summary>Backup types of a SQL Server protection step that a command line may ask for.</summary>
    Public Enum BackupTypes
        Original = 0
        Recommended = 1
        Stronger = 2
    End Enum

    ''' <summary>Rights a user holds on a job (Security.Rights).</summary>
    <Flags>
    Public Enum SyncAccessRight
        exec = &H1
    End Enum

    ''' <summary>Error numbers of the errors a Windows call reports (its error code, negated, as MELRADEX_ErrAttach records it).</summary>
    Public Enum ErrorCodes
        eInsufficientRights = -5
        ePathError = -3
        ''' <summary>A source path was found where none was expected.</summary>
        eSourcePathFound = -80
    End Enum

    ''' <summary>The current error, or an empty one (number 0) when there is none; set to make it current.</summary>
    Public Property MELRADEX_ThreadException As MELRADEXException
        Get
            Return If(m_LastError, New MELRADEXException(Me, "", False))
        End Get
        Set(value As MELRADEXException)
            m_LastError = If(value IsNot Nothing AndAlso value.ErrNumber = 0 AndAlso value.Message = "", Nothing, value)
        End Set
    End Property

    ''' <summary>Records a Windows error (ErrNumber, or the thread's last error when 0) as the current error and throws it.</summary>
    Public Sub MELRADEX_ApiRaise(ErrNumber As Integer, Source As String, Optional Description As String = "", Optional Trace As Boolean = True)
        If ErrNumber = 0 Then ErrNumber = Runtime.InteropServices.Marshal.GetLastWin32Error
        Dim Text As String = New ComponentModel.Win32Exception(Math.Abs(ErrNumber)).Message
        MELRADEX_ErrAttach(-Math.Abs(ErrNumber), Source & ": " & If(Len(Description) > 0, Description & " ", "") & Text, Trace)
        Throw m_LastError
    End Sub

    ''' <summary>A byte count as text: "512 bytes", "1.5 KB", "2.25 MB", "3 GB", ...</summary>
    Public Function MELRADEX_ByteCountToString(Bytes As Decimal) As String
        Dim Units = {"bytes", "KB", "MB", "GB", "TB", "PB"}
        Dim Value As Decimal = Bytes, Unit As Integer
        Do While Math.Abs(Value) >= 1024 AndAlso Unit < Units.Length - 1
            Value /= 1024 : Unit += 1
        Loop
        Return If(Unit = 0, Bytes.ToString("#,##0"), Value.ToString("#,##0.##")) & " " & Units(Unit)
    End Function

    ''' <summary>A byte count as text; Exact gives the count itself, grouped ("1,234,567 bytes").</summary>
    Public Function MELRADEX_FormatByteCount(Bytes As Decimal, Optional Exact As Boolean = False, Optional Reserved1 As Boolean = False, Optional Reserved2 As Boolean = False, Optional Reserved3 As Boolean = False) As String
        Return If(Exact, Bytes.ToString("#,##0") & " bytes", MELRADEX_ByteCountToString(Bytes))
    End Function

    ''' <summary>A duration in seconds as text, "1:02:03" (hours, minutes, seconds), with the days first when there are any.</summary>
    Public Function MELRADEX_FormatDuration(Seconds As Double, Optional Reserved1 As Boolean = False, Optional Reserved2 As Boolean = False, Optional Reserved3 As Boolean = False) As String
        Return TimeSpanDisplay(TimeSpan.FromSeconds(Seconds))
    End Function

    Public Function MELRADEX_TimeSpanDisplay(Span As TimeSpan) As String
        Return TimeSpanDisplay(Span)
    End Function

    ''' <summary>A time span as text: "2.03:04:05" with days, "3:04:05" without.</summary>
    Public Shared Function TimeSpanDisplay(Span As TimeSpan) As String
        Return If(Span.Days <> 0, Span.Days & ".", "") & String.Format("{0}:{1:00}:{2:00}", Span.Hours, Span.Minutes, Span.Seconds)
    End Function

    ''' <summary>The memory the program uses, for the trace.</summary>
    Public Function MELRADEX_MemoryReport() As String
        Return String.Format("Managed memory={0}, working set={1}", MELRADEX_ByteCountToString(GC.GetTotalMemory(False)), MELRADEX_ByteCountToString(Environment.WorkingSet))
    End Function

    ''' <summary>A file time (FILETIME) within the range a file may carry; one outside it becomes 0,
    ''' or the nearest bound when Clamp is True.</summary>
    Public Function ValidFileTime(FileTime As Long, Optional Clamp As Boolean = False) As Long
        Dim Min As Long = New Date(1980, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc, Max As Long = Date.MaxValue.ToFileTimeUtc
        If FileTime >= Min AndAlso FileTime <= Max Then Return FileTime
        Return If(Clamp, If(FileTime < Min, Min, Max), 0)
    End Function

    ''' <summary>The items of a list, comma-separated; Quote puts each in quotes.</summary>
    Public Shared Function DisplayArray(Items As IEnumerable, Optional Quote As Boolean = False) As String
        If Items Is Nothing Then Return ""
        Return String.Join(", ", Items.Cast(Of Object).Select(Function(i) If(Quote, """" & Convert.ToString(i) & """", Convert.ToString(i))))
    End Function

    ''' <summary>Waits up to Timeout ms for Wait to be set, looking every Interval ms so that the
    ''' thread stays responsive; True when it was set.</summary>
    Public Shared Function EnabledEventWait(Wait As Threading.WaitHandle, Timeout As Integer, Interval As Integer) As Boolean
        Dim Until As Date = Date.UtcNow.AddMilliseconds(Timeout)
        Do
            If Wait.WaitOne(Interval) Then Return True
        Loop While Date.UtcNow < Until
        Return False
    End Function
End Class
