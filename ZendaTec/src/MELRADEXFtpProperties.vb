Imports System.Runtime.Serialization
''' <summary>
''' The FTP or SFTP server of an action path: host, port, login, security, proxy and transfer
''' settings.
''' </summary>
<DataContract>
Public Class MELRADEXFtpProperties

    Public Enum ConnectionType As Integer
        Ftp = 0
        Sftp = 1
    End Enum

    ''' <summary>The Flags of an FTP profile.</summary>
    <Flags> Public Enum MELRADEXFtpFlags As Integer
        IgnoreCertificateErrors = 1
    End Enum

    <DataMember(Order:=1)> Public Property FtpConnectionType As Integer
    <DataMember(Order:=2)> Public Property IsSftp As Boolean
    <DataMember(Order:=3)> Public Property HostName As String = ""
    <DataMember(Order:=4)> Public Property PortNumber As Integer
    <DataMember(Order:=5)> Public Property UserName As String
    <DataMember(Order:=6)> Public Property UserPassword As String
    <DataMember(Order:=7)> Public Property UsePassive As Boolean
    <DataMember(Order:=8)> Public Property FtpPathIsAbsolute As Boolean
    <DataMember(Order:=9)> Public Property UseTempFolder As Boolean
    <DataMember(Order:=10)> Public Property CanSetModTime As Boolean
    ''' <summary>0 for none; else the TLS mode of the connection.</summary>
    <DataMember(Order:=11)> Public Property FtpSecurityType As Integer
    <DataMember(Order:=12)> Public Property AllowedTlsCipherSuites As Long
    <DataMember(Order:=13)> Public Property AllowedTlsProtocols As Integer
    <DataMember(Order:=14)> Public Property UseClearChannelCmds As Boolean
    ''' <summary>0 for none.</summary>
    <DataMember(Order:=15)> Public Property ProxyType As Integer
    <DataMember(Order:=16)> Public Property ProxyHostName As String
    <DataMember(Order:=17)> Public Property ProxyPortNumber As Integer
    <DataMember(Order:=18)> Public Property ProxyUserName As String
    <DataMember(Order:=19)> Public Property ProxyPassword As String
    ''' <summary>Bits per second; 0 for no limit.</summary>
    <DataMember(Order:=20)> Public Property TargetTransferRate As Integer
    <DataMember(Order:=21)> Public Property IsFileCatalystServer As Boolean
    ''' <summary>A TLS server's certificate is accepted even when it does not verify.</summary>
    <DataMember(Order:=22)> Public Property IgnoreCertificateErrors As Boolean
End Class
