Imports System.Runtime.Serialization
''' <summary>
''' The state of an agent's file I/O service: its version, the time it started and its clock, and
''' the features of its computer.
''' </summary>
<DataContract>
Public Class IOServiceStatus

    <Flags>
    Public Enum SystemFeatures As Integer
        None = 0
        NTFSLockInstalled = 1
        ''' <summary>The service runs as many copies as it takes: no more now.</summary>
        ServiceThrottleDisabled = 2
    End Enum

    <DataMember(Order:=1)> Public Property ServiceVersion As Integer
    <DataMember(Order:=2)> Public Property ServiceRelease As Integer
    <DataMember(Order:=3)> Public Property ServiceVersionString As String
    <DataMember(Order:=4)> Public Property OSVersionString As String
    <DataMember(Order:=5)> Public Property ServiceStartTime As Date
    <DataMember(Order:=6)> Public Property CurrentUTCTime As Date
    <DataMember(Order:=7)> Public Property DBDateZero As Date
    ''' <summary>Minutes from UTC of the computer's time zone.</summary>
    <DataMember(Order:=8)> Public Property TimeZoneUtcOffset As Integer
    <DataMember(Order:=9)> Public Property RDCVersion As Integer
    <DataMember(Order:=10)> Public Property MinimumRDCVersion As Integer
    <DataMember(Order:=11)> Public Property SystemFeatureFlags As SystemFeatures
End Class
