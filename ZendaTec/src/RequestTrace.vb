Imports System.Runtime.Serialization
''' <summary>
''' A request to trace: how a program or an agent's service is to write its trace. The programs
''' name the same request types in several ways; each way is one value here.
''' </summary>
<DataContract>
Public Class RequestTrace
    Public Enum RequestTypes As Int32
        ''' <summary>Trace every line as it comes.</summary>
        TraceBasic = 1
        ''' <summary>Trace into a wrapping buffer of the latest lines.</summary>
        TraceFull = 2
        RtypeNull = 0
        TraceStart = TraceBasic
        LogTraceStartLine = TraceBasic
        RtypeImmed = TraceBasic
        StartDefault = TraceBasic
        StartCurrent = TraceBasic
        RequestTrace = TraceBasic
        ''' <summary>Trace as the agent configuration sets it.</summary>
        RequestTypeSet = TraceBasic
        TraceStartWrap = TraceFull
        LogTraceWrap = TraceFull
        RtypeWrap = TraceFull
        StartProgOnly = TraceFull
        StartRolling = TraceFull
        ''' <summary>Stop the trace.</summary>
        TraceStop = 3
        LogTraceStop = TraceStop
        [Stop] = TraceStop
        ''' <summary>The agent configuration turned the trace off.</summary>
        RequestTypeDisable = TraceStop
        ''' <summary>Close the trace file and go on in a new one.</summary>
        TraceSplit = 4
        LogTraceSplit = TraceSplit
        StartNew = TraceSplit
        CycleLogFile = TraceSplit
        ''' <summary>Trace as the agent configuration sets it, in a new file.</summary>
        RequestTypeClear = TraceSplit
        ''' <summary>Write the wrapping buffer out to a trace file, and close it.</summary>
        TraceWrapDump = 5
        LogTraceDumpFull = TraceWrapDump
        DumpCurrent = TraceWrapDump
        WrapTraceNotify = TraceWrapDump
        ''' <summary>Write the wrapping buffer out to a trace file, and keep that file open.</summary>
        TraceWrapDumpStop = 6
        LogTraceDumpToEndOfError = TraceWrapDumpStop
        DumpPrior = TraceWrapDumpStop
        WrapTrace = TraceWrapDumpStop
        TraceToSingleFile = TraceBasic
        TraceToRotatingFile = TraceFull
    End Enum

    <DataMember(Order:=1)> Public Property RequestType As RequestTypes
    ''' <summary>The job whose trace is meant; Guid.Empty for the service's own.</summary>
    <DataMember(Order:=2)> Public Property JobId As Guid
    ''' <summary>The job's key at the journal service; Guid.Empty for the service's own trace.</summary>
    <DataMember(Order:=3)> Public Property JobKey As Guid
    <DataMember(Order:=4)> Public Property JobDisplayId As String
    <DataMember(Order:=5)> Public Property ComServiceId As Guid
    <DataMember(Order:=6)> Public Property LogDetailLevel As MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels
    ''' <summary>The folder of the trace; empty keeps the current one.</summary>
    <DataMember(Order:=7)> Public Property TraceFolder As String
    <DataMember(Order:=8)> Public Property RequestorMachine As String
    <DataMember(Order:=9)> Public Property RequestorUserId As String

    Public Overrides Function ToString() As String
        Return String.Format("RequestTrace RequestType={0}, LogDetailLevel={1}, TraceFolder={2}, JobKey={3}, JobId={4}, JobDisplayId={5}, ComServiceId={6}, Requestor={7} on {8}",
                             RequestType, LogDetailLevel, TraceFolder, JobKey, JobId, JobDisplayId, ComServiceId, RequestorUserId, RequestorMachine)
    End Function
End Class
