Imports System.Runtime.Serialization
Imports MELRADEXEnumLib.MELRADEXEnums
''' <summary>The run of a job: what it is, its state, its step and its times (UTC; 1/1/1900 for none).</summary>
<DataContract>
Public Class JobStatus
    ''' <summary>
    ''' The string and date defaults are set when the object is constructed. A
    ''' DataContractSerializer creates objects without running the constructor, so a member missing
    ''' from a message reads as Nothing or Date.MinValue, not as these defaults.
    ''' </summary>
    <DataMember(Order:=1)> Public Property DBGuid As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String = ""
    <DataMember(Order:=3)> Public Property JobName As String = ""
    <DataMember(Order:=4)> Public Property JobType As SyncObjectTypes
    <DataMember(Order:=5)> Public Property JobStatus As JobObjectStatus
    <DataMember(Order:=6)> Public Property ExecId As Int32
    <DataMember(Order:=7)> Public Property FolderId As Int32
    <DataMember(Order:=8)> Public Property ScheduleId As Int32
    <DataMember(Order:=9)> Public Property RelationId As Int32
    <DataMember(Order:=10)> Public Property RelationName As String = ""
    <DataMember(Order:=11)> Public Property CurStep As Int32
    <DataMember(Order:=12)> Public Property NumSteps As Int32
    ''' <summary>
    ''' #1/1/1900# is read in month/day/year form whatever the culture. Compare a time against it to
    ''' tell whether the time is unset.
    ''' </summary>
    <DataMember(Order:=13)> Public Property JobStartTime As Date = #1/1/1900#
    <DataMember(Order:=14)> Public Property JobCompletedTime As Date = #1/1/1900#
    <DataMember(Order:=15)> Public Property RelationStartTime As Date = #1/1/1900#
    <DataMember(Order:=16)> Public Property NextExecution As Date = #1/1/1900#
    <DataMember(Order:=17)> Public Property ServerName As String = ""
End Class
