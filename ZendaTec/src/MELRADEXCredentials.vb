Imports System.Runtime.Serialization
''' <summary>
''' What a program hands an agent's file I/O service for a job: the job, its agent configuration
''' (ConnectionDB, the XML of a DBAgentConfig), the credentials per computer and how to use them.
''' </summary>
<DataContract>
Public Class MELRADEXCredentials

    <Flags>
    Public Enum CredentialsFlags As Integer
        None = &H0
        LocalHostDRsync = &H1
        RestoreUserProfile = &H2
        UseWindowsCredentials = &H4
    End Enum

    ''' <summary>The credentials of one computer.</summary>
    <DataContract>
    Public Class MachineCredential
        <DataMember(Order:=1)> Public Property MachineNameUpper As String
    End Class

    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String
    <DataMember(Order:=3)> Public Property Flags As CredentialsFlags
    <DataMember(Order:=4)> Public Property ConnectionDB As String
    <DataMember(Order:=5)> Public Property Credentials As List(Of MachineCredential)
    ''' <summary>The time a message takes between the program and the agent, in milliseconds.</summary>
    <DataMember(Order:=6)> Public Property Latency As Integer

    Public Overrides Function ToString() As String
        Return String.Format("MELRADEXCredentials JobId={0}, JobDisplayId={1}, Flags={2}, Latency={3}", JobId, JobDisplayId, Flags, Latency)
    End Function
End Class
