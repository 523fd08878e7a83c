Imports System.Runtime.Serialization
''' <summary>
''' A request to trace: how a program or an agent's service is to write its trace.
''' </summary>
<DataContract>
Public Class RequestTrace
    Public Enum RequestTypes As Int32
        ''' <summary>Trace every line as it comes.</summary>
        TraceBasic = 1
        ''' <summary>Trace into a wrapping buffer of the latest lines.</summary>
        TraceFull = 2
        RtypeNull = 0
        ''' <summary>Start the trace, a line at a time.</summary>
        LogTraceStartLine = 10
        RtypeImmed = LogTraceStartLine
        RequestTrace = LogTraceStartLine
        ''' <summary>Start the trace into the wrapping buffer.</summary>
        LogTraceWrap = 11
        RtypeWrap = LogTraceWrap
        LogTraceStop = 12
        ''' <summary>Close the trace file and go on in a new one.</summary>
        LogTraceSplit = 13
        ''' <summary>Write the wrapping buffer out.</summary>
        LogTraceDumpFull = 14
        LogTraceDumpToEndOfError = 15
        ''' <summary>Set the trace of the agent's service, clearing it first.</summary>
        RequestTypeClear = 16
        RequestTypeSet = 17
        RequestTypeDisable = 18
    End Enum

    <DataMember(Order:=1)> Public Property RequestType As RequestTypes
    ''' <summary>The job whose trace is meant; Guid.Empty for the service's own.</summary>
    <DataMember(Order:=2)> Public Property JobId As Guid
    <DataMember(Order:=3)> Public Property JobKey As Guid
    <DataMember(Order:=4)> Public Property JobDisplayId As String
    <DataMember(Order:=5)> Public Property ComServiceId As Guid
    <DataMember(Order:=6)> Public Property LogDetailLevel As MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels
    ''' <summary>The folder of the trace; empty keeps the current one.</summary>
    <DataMember(Order:=7)> Public Property TraceFolder As String
    <DataMember(Order:=8)> Public Property RequestorMachine As String
    <DataMember(Order:=9)> Public Property RequestorUserId As String
End Class
