' Stand-in for the TLS and proxy settings of Rebex's FTP and SFTP clients, which can't be had here: the
' values the profiles store (security mode, protocol versions, cipher suites, proxy types). The FTP client
' of this stand-in hands the security mode and the proxy on to FluentFTP, the SFTP client its proxy to SSH.NET.
Namespace Net

    ''' <summary>How an FTP connection is secured: not at all, TLS from the start, or TLS after AUTH TLS.</summary>
    Public Enum SslMode
        None = 0
        Implicit = 1
        Explicit = 2
    End Enum

    <Flags> Public Enum TlsVersion
        None = 0
        Ssl30 = 1
        Tls10 = 2
    End Enum

    <Flags> Public Enum TlsCipherSuite
        None = 0
    End Enum

    Public Enum TlsDebugLevel
        None
        Commands
    End Enum

    ''' <summary>The proxy an FTP connection goes through.</summary>
    Public Enum FtpProxyType
        None = 0
        Socks4 = 1
        Socks5 = 2
        HttpConnect = 3
    End Enum

    ''' <summary>The proxy an SFTP connection goes through.</summary>
    Public Enum ProxyType
        None = 0
        Socks4 = 1
        Socks5 = 2
        HttpConnect = 3
    End Enum

    ''' <summary>What checks a TLS server's certificate; handed in with TlsParameters.</summary>
    Public Interface ICertificateVerifier
    End Interface

    Public Class TlsParameters
        Public Property AllowedSuites As TlsCipherSuite
        Public Property CommonName As String
        Public Property Version As TlsVersion
        Public Property CertificateVerifier As ICertificateVerifier
    End Class

    Public Class FtpProxy
        Public Property Host As String
        Public Property Port As Integer
        Public Property ProxyType As FtpProxyType
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class Proxy
        Public Property Host As String
        Public Property Port As Integer
        Public Property ProxyType As ProxyType
        Public Property UserName As String
        Public Property Password As String
    End Class

End Namespace
