Imports System.Runtime.Serialization
''' <summary>
''' What a program and an agent's file I/O service tell each other when the program connects:
''' product, version, computer name, the job's key and the service's public certificate.
''' </summary>
<DataContract>
Public Class FileIOConnectData

    <Flags>
    Public Enum ConnectFlags As Integer
        None = 0
        ''' <summary>The program keeps the connections it already has to the service.</summary>
        ReuseExistingConnection = 1
        ''' <summary>The service works with the Windows account of the caller.</summary>
        UseWindowsCredentials = 2
        ''' <summary>The program is older than the service takes.</summary>
        ServiceUpgradeRequired = 4
    End Enum

    <DataMember(Order:=1)> Public Property ProductId As DorleTra.MELRADEXCommon.ProductIds
    <DataMember(Order:=2)> Public Property VersionString As String
    <DataMember(Order:=3)> Public Property VersionInt As Integer
    <DataMember(Order:=4)> Public Property Flags As ConnectFlags
    <DataMember(Order:=5)> Public Property ComputerName As String
    <DataMember(Order:=6)> Public Property JobKey As Guid
    <DataMember(Order:=7)> Public Property PublicCert As String
    <DataMember(Order:=8)> Public Property ExData As DorleTra.MELRADEXExceptionData

    Public Overrides Function ToString() As String
        Return String.Format("FileIOConnectData ProductId={0}, VersionString={1}, Flags={2}, ComputerName={3}, JobKey={4}", ProductId, VersionString, Flags, ComputerName, JobKey)
    End Function
End Class
