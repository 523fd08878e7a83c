Imports System.Runtime.Serialization

'''<summary>A computer's details as its agent's file I/O service reports them: name, role, version, domain and network.</summary>
<DataContract()> _
Public Structure ServerInfo
  ''' <summary>
  ''' A bit set whose only bit is IsServer, so a value is either None or IsServer.
  ''' </summary>
  <Flags()> _
  Public Enum MELRADEXServerInfoFlags As Integer
    None = 0
    IsServer = 1
  End Enum

  ''' <summary>
  ''' Without Order, the DataContractSerializer writes these fields in alphabetical order of their
  ''' names, not in the order declared here.
  ''' </summary>
  <DataMember()> Public ServerName As String
  <DataMember()> Public Comment As String
  <DataMember()> Public SV_Type As MELRADEXEnumLib.WinAPIs.SV_101_TYPES
  <DataMember()> Public VersionMajor As Integer
  <DataMember()> Public VersionMinor As Integer
  <DataMember()> Public PlatformID As Integer
  <DataMember()> Public SID As String
  <DataMember()> Public SIDNameUse As MELRADEXEnumLib.WinAPIs.SID_NAME_USE
  <DataMember()> Public DomainName As String
  <DataMember()> Public Provider As String
  <DataMember()> Public ProviderVersion As Integer
  <DataMember()> Public NetType As Integer
  ''' <summary>
  ''' Holds MELRADEXServerInfoFlags bits, so its only named values are None and IsServer.
  ''' </summary>
  <DataMember()> Public Flags As MELRADEXServerInfoFlags
  <DataMember()> Public ErrorCode As Integer
End Structure
