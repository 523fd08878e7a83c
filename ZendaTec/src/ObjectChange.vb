Imports System.Runtime.Serialization
Imports MELRADEXEnumLib.MELRADEXEnums
''' <summary>A schedule, relation or scheduler whose state or definition changed.</summary>
<DataContract>
Public Class ObjectChange
    <DataMember(Order:=1)> Public Property DBGuid As Guid
    <DataMember(Order:=2)> Public Property JobId As Guid
    <DataMember(Order:=3)> Public Property ScheduleId As Int32
    <DataMember(Order:=4)> Public Property RelationId As Int32
    <DataMember(Order:=5)> Public Property RuleSetId As Guid
    <DataMember(Order:=6)> Public Property RuleNumber As Int32
    <DataMember(Order:=7)> Public Property FolderId As Int32
    <DataMember(Order:=8)> Public Property JobName As String = ""
    <DataMember(Order:=9)> Public Property NewStatus As JobObjectStatus
    <DataMember(Order:=10)> Public Property NextExecution As Date = #1/1/1900#
    <DataMember(Order:=11)> Public Property PropertyType As PropertyPageTypes
    ''' <summary>The control token of a Jet database at the change; 0 for SQL Server.</summary>
    <DataMember(Order:=12)> Public Property JetToken As Int32
    ''' <summary>ObjChangeFlags, StatusObjectFlags and PublisherInfo.ObjectKeyData.ObjectKeyFlags bits.</summary>
    <DataMember(Order:=13)> Public Property Flags As ObjChangeFlags

    <Flags()> Public Enum ObjChangeFlags As Int32
        None = 0
        Source = &H1
        StatusChanged = &H2
        SchedulerStatus = &H4
    End Enum
End Class
