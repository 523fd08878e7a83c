Imports MELRADEXEnumLib
Imports ZendaTec
Imports DorleTra
Imports Rebex.Net
Imports MELRADEXLicenseLib4
Imports System.IO
Imports System.Threading
Imports MELRADEXBrowseLib
Imports Rebex.IO
Imports ValriRiaLib
Imports MELRADEXComServiceSetLib

''' <summary>
''' Wraps one Rebex Ftp or Sftp client behind a common set of file, folder and listing operations.
''' It also keeps a process-wide pool of idle connections. Instances are created only through
''' GetFTPConnection and are handed back through ReleaseFTPConnection. Properties.IsSftp decides
''' which of m_FtpClient and m_SftpClient a method uses. Nearly every public operation calls Connect
''' first, so a caller can use a pooled instance without knowing whether it is still logged in.
''' Connect either connects and logs in, or only resets the working folder when the client is
''' already Ready.
''' </summary>
Public Class MELRADEXFtp : Implements IDisposable

    ''' <summary>
    ''' Prefix used to build the RoutineName passed to MELRADEX_RoutinePush in each method.
    ''' </summary>
    Private ModuleName As String = "MELRADEXFtp"
    Private m_Properties As MELRADEXFtpProperties = Nothing
    Private m_FtpClient As Ftp = Nothing
    Private m_SftpClient As Sftp = Nothing
    Private m_TlsParameter As TlsParameters = Nothing
    ''' <summary>
    ''' The server's current directory read right after login. NormalizePath prepends it to relative
    ''' SFTP paths. Connect changes back to it when an FTP client is already Ready.
    ''' </summary>
    Private m_HomeDir As String = String.Empty
    Private m_RootPath As String = String.Empty
    ''' <summary>
    ''' Set once CheckTempPathUse has run its probe, so the probe upload and rename happen at most
    ''' once per instance.
    ''' </summary>
    Private m_HaveCheckedFtpTemp As Boolean = False
    ''' <summary>
    ''' Holds the last FTP command text; only FtpClient_CommandSent writes it.
    ''' </summary>
    Private m_LastCommandSent As String = String.Empty
    ''' <summary>
    ''' Updated by both transfer progress handlers with the running byte count of the current
    ''' transfer.
    ''' </summary>
    Private m_BytesTransferred As Long = 0
    ''' <summary>
    ''' Holds the pending listing from EnumerateFolder. FillFindData removes items from the front,
    ''' so the listing empties across successive calls.
    ''' </summary>
    Private m_FtpFileList As FtpList = Nothing
    Private m_SftpFileList As SftpItemCollection = Nothing
    ''' <summary>
    ''' Wildcard mask from the last EnumerateFolder. FillFindData applies it with the VB Like
    ''' operator, and an empty mask lets every entry through.
    ''' </summary>
    Private m_SearchString As String
    ''' <summary>
    ''' The stream opened by PrepareForCopy; CloseFile closes it and Dispose disposes it.
    ''' </summary>
    Private m_FileStream As Stream = Nothing
    ''' <summary>
    ''' OpenFile sets this and m_DestFilePath and m_FileAccess; PrepareForCopy and CloseFile read
    ''' them, so OpenFile must run first.
    ''' </summary>
    Private m_FilePath As MELRADEXPathInfo = Nothing
    Private m_DestFilePath As MELRADEXPathInfo = Nothing
    Private m_FileAccess As AccessFlags = CType(0, AccessFlags)
    ''' <summary>
    ''' Shared by every instance and held by a thread, not an object. It serializes CheckTempPathUse
    ''' and RemoveDirectory. A Mutex can be taken again by the thread that owns it, so the recursive
    ''' RemoveDirectory reached through DeleteFolderContents does not block itself. Each WaitOne is
    ''' matched by a ReleaseMutex in a Finally.
    ''' </summary>
    Private Shared s_LockTempFolder As New Mutex(False)
    ''' <summary>
    ''' Serializes MakeNestedDirs across all instances and threads, so two jobs do not build the
    ''' same folder chain at once.
    ''' </summary>
    Private Shared LockMakeDirs As New Mutex(False)
    ''' <summary>
    ''' Holds only idle connections. GetFTPConnection removes an entry before handing it out, so one
    ''' instance is never given to two callers at the same time. Every access to the list is done
    ''' under SyncLock on the list itself.
    ''' </summary>
    Private Shared s_ConnectionPool As New List(Of MELRADEXFtp)
    ''' <summary>
    ''' Time the instance was last returned to the pool. GetFTPConnection disposes pooled entries
    ''' whose time is more than three minutes old.
    ''' </summary>
    Private m_WhenAddedToConnectionPool As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Ensures the Shared FtpItem.ItemParse handler is attached once for the process rather than
    ''' once per connection.
    ''' </summary>
    Private Shared Property RebexParseHandlerActive As Boolean = False
    Private Shared RebexParserLock As Object = New Object()

    ''' <summary>
    ''' Hands out a pooled connection whose key matches Properties, or else a new instance that has
    ''' not connected yet. The caller must return it with ReleaseFTPConnection. Searching also
    ''' prunes the pool: entries that are stale or not Ready are removed and disposed as they are
    ''' passed over.
    ''' </summary>
    Friend Shared Function GetFTPConnection(ByVal Properties As MELRADEXFtpProperties) As MELRADEXFtp
        Const RoutineName As String = "MELRADEXFtp.GetFTPConnection"

        Dim PopCount As Integer

        ' A null Properties or an empty HostName is rejected before the pool is touched.
        If Properties Is Nothing Then
            Throw New ArgumentNullException("Properties")
        End If

        If String.IsNullOrEmpty(Properties.HostName) Then
            Throw New ArgumentException(MELRADEX_Msg(4201))
        End If

        Dim newFTPClass As MELRADEXFtp = Nothing
        Try
            ' MELRADEX_RoutinePush returns a count that the Finally passes to MELRADEX_RoutinePop,
            ' so the routine stack is unwound even when an exception is thrown. Every method in
            ' this class follows this pattern.
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            'Search the existing connetion pool for a recently used connection for
            'this server/port that is not in use
            SyncLock s_ConnectionPool
                ' Cut-off for reuse. An entry released four minutes ago is older than this and
                ' gets disposed, while one released one minute ago can be reused.
                Dim OldestAllowed As DateTime = DateTime.UtcNow.AddMinutes(-3)
                Dim SearchName As String = CreateConnectionKey(Properties)
                ' The loop runs backwards because RemoveAt shifts the later items down; a forward
                ' index would skip the element that follows each removal.
                For i As Integer = s_ConnectionPool.Count - 1 To 0 Step -1
                    Dim FTP As MELRADEXFtp = s_ConnectionPool(i)
                    ' An entry is discarded if it is stale or if either client exists and is not
                    ' Ready, for example after a server drop. This check runs before the key
                    ' comparison, so a non-matching entry can still be disposed during this
                    ' search.
                    If DateTime.Compare(FTP.m_WhenAddedToConnectionPool, OldestAllowed) < 0 OrElse
                        (Not FTP.m_FtpClient Is Nothing AndAlso FTP.m_FtpClient.State <> FtpState.Ready) OrElse
                        (Not FTP.m_SftpClient Is Nothing AndAlso FTP.m_SftpClient.State <> SftpState.Ready) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Releasing FTP connection for " & FTP.DisplayName)
                        End If
                        s_ConnectionPool.RemoveAt(i)
                        FTP.Dispose() 'Junk connection
                    ElseIf FTP.ConnectionKey = SearchName Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Reusing FTP connection for " & FTP.DisplayName)
                        End If
                        s_ConnectionPool.RemoveAt(i) 'It's in use so not in the pool
                        newFTPClass = FTP
                        Return newFTPClass
                    End If
                Next i
            End SyncLock

            'Create new connection
            newFTPClass = New MELRADEXFtp(Properties)
            ' The first caller to create a new connection attaches the parser that fills in
            ' listing lines Rebex could not parse itself.
            If Not RebexParseHandlerActive Then
                AddHandler FtpItem.ItemParse, AddressOf FileCatalystItemParser
                RebexParseHandlerActive = True
            End If
            Return newFTPClass
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Function

    ''' <summary>
    ''' Returns a connection to the pool, or disposes it if it cannot be reused. Dispose is chosen
    ''' when a client exists but is not Ready, or when no client was ever created, which covers an
    ''' instance that never connected. Any other instance has its pool timestamp refreshed and is
    ''' appended for GetFTPConnection to find.
    ''' </summary>
    Friend Shared Sub ReleaseFTPConnection(ByVal FTPClass As MELRADEXFtp)
        Const RoutineName As String = "MELRADEXFtp.ReleaseFTPConnection"

        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            'Test for a bad connection
            If (Not FTPClass.m_FtpClient Is Nothing AndAlso FTPClass.m_FtpClient.State <> FtpState.Ready) OrElse
                (Not FTPClass.m_SftpClient Is Nothing AndAlso FTPClass.m_SftpClient.State <> SftpState.Ready) OrElse
                (FTPClass.m_FtpClient Is Nothing AndAlso FTPClass.m_SftpClient Is Nothing) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Disposing invalid FTP connection for " & FTPClass.DisplayName)
                End If
                FTPClass.Dispose()
                Return
            End If

            'Good connection so save it
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Saving connection for " & FTPClass.DisplayName)
            End If
            SyncLock s_ConnectionPool
                ' The three-minute reuse window counts from this release, not from when the
                ' connection was first made.
                FTPClass.m_WhenAddedToConnectionPool = DateTime.UtcNow
                s_ConnectionPool.Add(FTPClass)
            End SyncLock
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Text used in log messages. For a host H on port 21 it gives the connection type's enum name
    ''' followed by " H:21". It returns an empty string after Dispose has cleared m_Properties.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String
        Get
            If m_Properties Is Nothing Then
                Return ""
            Else
                With Properties
                    Return String.Format("{0} {1}:{2}",
                                         CType(.FtpConnectionType, MELRADEXFtpProperties.ConnectionType).ToString,
                                         .HostName, .PortNumber)
                End With
            End If
        End Get

    End Property

    ''' <summary>
    ''' Builds the pool lookup key as "type|HOST:port|user|password". The host is upper-cased, so
    ''' "ftp.a" and "FTP.A" share connections, but user name and password are compared exactly. For
    ''' example, type T, host "ftp.a", port 21, user u and password p give "T|FTP.A:21|u|p".
    ''' </summary>
    Private Shared Function CreateConnectionKey(ByVal Properties As MELRADEXFtpProperties) As String
        With Properties
            Return CType(.FtpConnectionType, MELRADEXFtpProperties.ConnectionType).ToString & "|" &
                                .HostName.ToUpperInvariant & ":" & CStr(.PortNumber) & "|" &
                                .UserName & "|" &
                                .UserPassword
        End With
    End Function

    ''' <summary>
    ''' Computed once in the constructor and never changed, so the pool matches on the settings the
    ''' instance was created with.
    ''' </summary>
    Private _ConnectionKey As String
    Public ReadOnly Property ConnectionKey As String
        Get
            Return _ConnectionKey
        End Get
    End Property

    ''' <summary>
    ''' Private, so GetFTPConnection is the only way to get an instance. It stores the settings and
    ''' key but opens no network connection; that waits for the first Connect.
    ''' </summary>
    Private Sub New(ByVal Properties As MELRADEXFtpProperties)
        Dim RoutineName As String = ModuleName & ".New"

        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            m_Properties = Properties
            _ConnectionKey = CreateConnectionKey(Properties)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("New connection class created for " & DisplayName)
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    Public Property Properties As MELRADEXFtpProperties
        Get
            Return m_Properties
        End Get
        Private Set(ByVal value As MELRADEXFtpProperties)
            m_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' Brings the client to a logged-in state, or leaves it there. For FTP the client state decides
    ''' the path. With no client, or a disposed one, a new client is built and configured. A
    ''' Disconnected client is reused and goes through proxy setup, connect and login again. A Ready
    ''' client only changes to m_HomeDir and returns. Any other state throws. SourceServerName and
    ''' DestServerName are used only by TargetBandWidth. Errors are attached with message 389 and
    ''' raised through MELRADEX_ErrRaise.
    ''' </summary>
    Friend Sub Connect(ByVal JobState As JobStateItem, ByVal SourceServerName As String, ByVal DestServerName As String)
        Dim RoutineName As String = ModuleName & ".Connect"

        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            ' Logs the settings in effect before connecting, with the TLS details only for FTP.
            ' Proxy user names are logged but passwords are not.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Establishing {0} connection to server {1}",
                                            m_Properties.FtpConnectionType, m_Properties.HostName))
                If Not m_Properties.IsSftp Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("..... Port:{0}, Passive:{1}, Security:{2}, Suites:{3}, Versions:{4}, ClearChannelCmds:{5} ",
                                                         New Object() {m_Properties.PortNumber, m_Properties.UsePassive,
                                                          m_Properties.FtpSecurityType, m_Properties.AllowedTlsCipherSuites,
                                                          m_Properties.AllowedTlsProtocols, IIf(m_Properties.UseClearChannelCmds, "Yes", "No")}))
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("..... Port:{0} ",
                                                         m_Properties.PortNumber))
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("..... ProxyType:{0}, ProxyHost:{1}, ProxyPort:{2}, ProxyUserName:{3}",
                                                     New Object() {m_Properties.ProxyType, m_Properties.ProxyHostName, m_Properties.ProxyPortNumber, m_Properties.ProxyUserName}))
            End If

            If Not m_Properties.IsSftp Then
                'Test for Connected state
                If m_FtpClient Is Nothing OrElse m_FtpClient.State = FtpState.Disposed Then
                    ' Client-wide settings are applied only when a new client object is made. A
                    ' reused Disconnected client keeps its earlier settings, including its speed
                    ' limits.
                    m_FtpClient = New Ftp()
                    'Set up for best performance
                    m_FtpClient.TransferMode = FtpTransferMode.Zlib
                    m_FtpClient.UploadBufferLength = 256 * 1024
                    m_FtpClient.Settings.UseLargeBuffers = True
                    ' Rebex treats a Timeout of 0 as no limit, so long uploads and downloads are
                    ' not cut off.
                    m_FtpClient.Timeout = 0  'Don't let downloads/uploads timeout

                    ' The limit is the most restrictive nonzero value found by TargetBandWidth,
                    ' and the upload limit below is set to the same value.
                    m_FtpClient.MaxDownloadSpeed = TargetBandWidth(m_Properties, JobState, SourceServerName, DestServerName)
                    m_FtpClient.MaxUploadSpeed = m_FtpClient.MaxDownloadSpeed
                    ' When this bit of the log DetailLevel is set, Rebex debug output is written
                    ' to RebexLog.txt in the log folder.
                    If (cMELRADEX.cMELRADEXLog.DetailLevel And &H20000) <> 0 Then
                        Dim LogFileName As String = cMELRADEX.cMELRADEXLog.LogFolder & "RebexLog.txt"
                        m_FtpClient.LogWriter = New Rebex.FileLogWriter(LogFileName, Rebex.LogLevel.Debug)
                    End If
                ElseIf m_FtpClient.State = FtpState.Disconnected Then
                    'Reconnect with the existing client
                ElseIf m_FtpClient.State = FtpState.Ready Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & m_HomeDir)
                    End If
                    m_FtpClient.ChangeDirectory(m_HomeDir)
                    Return
                Else
                    Throw New Exception(String.Format(MELRADEX_Msg(4324), m_FtpClient.State))
                End If

                'If the client is not applying some sort of proxy then FtpProxyType.None will do the trick
                If m_Properties.ProxyType <> 0 Then
                    Dim Proxy As New FtpProxy()
                    With Proxy
                        If String.IsNullOrEmpty(m_Properties.ProxyHostName) Then
                            Throw New Exception(String.Format(MELRADEX_Msg(4202), m_Properties.HostName))
                        End If
                        .Host = m_Properties.ProxyHostName
                        .Port = m_Properties.ProxyPortNumber
                        .ProxyType = CType(m_Properties.ProxyType, FtpProxyType)
                        .UserName = m_Properties.ProxyUserName
                        ' Stored proxy and login credentials go through ProcessValue and then
                        ' TranslateFrom before use, with selector 1 for user names and 2 for
                        ' passwords. Empty values are passed on unchanged.
                        If Not String.IsNullOrEmpty(.UserName) Then
                            .UserName = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.ProxyUserName), 1)
                        End If
                        .Password = m_Properties.ProxyPassword
                        If Not String.IsNullOrEmpty(.Password) Then
                            .Password = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.ProxyPassword), 2)
                        End If
                    End With
                    m_FtpClient.Proxy = Proxy
                End If

                m_FtpClient.Passive = m_Properties.UsePassive
                ' Rebex TLS command tracing is switched on only while logging is active.
                m_FtpClient.TlsDebugLevel = TlsDebugLevel.None
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_FtpClient.TlsDebugLevel = TlsDebugLevel.Commands
                End If

                'If we are creating a secure connection, then create a secure handler
                If m_Properties.FtpSecurityType <> 0 Then
                    m_TlsParameter = New TlsParameters()
                    With m_TlsParameter
                        .AllowedSuites = CType(m_Properties.AllowedTlsCipherSuites, TlsCipherSuite)
                        .CommonName = m_Properties.HostName
                        .Version = CType(m_Properties.AllowedTlsProtocols, TlsVersion)
                        .CertificateVerifier = New RebexCertificateVerifier(cMELRADEX, m_Properties.IgnoreCertificateErrors)
                    End With
                End If

                'Connect
                UnregisterFtpEvents(m_FtpClient)
                RegisterForFtpEvents()

                ' The same FtpSecurityType value is cast to SslMode in both overloads, and only
                ' the TLS overload carries m_TlsParameter.
                If m_Properties.FtpSecurityType <> 0 Then
                    m_FtpClient.Connect(m_Properties.HostName, m_Properties.PortNumber, m_TlsParameter, CType(m_Properties.FtpSecurityType, SslMode))
                Else
                    m_FtpClient.Connect(m_Properties.HostName, m_Properties.PortNumber, CType(m_Properties.FtpSecurityType, SslMode))
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection to {0} has been established.", m_Properties.HostName))
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("     Enabled extensions: {0}", m_FtpClient.EnabledExtensions))
                End If

                'Check to see if a User Name is valid 
                Dim LoginName As String = m_Properties.UserName
                If Not String.IsNullOrEmpty(LoginName) Then
                    LoginName = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(LoginName), 1)
                End If
                Dim LoginPwd As String = m_Properties.UserPassword
                If Not String.IsNullOrEmpty(LoginPwd) Then
                    LoginPwd = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(LoginPwd), 2)
                End If
                m_FtpClient.Login(LoginName, LoginPwd)

                'Note home directory for later reference
                m_HomeDir = m_FtpClient.GetCurrentDirectory()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Home directory for Ftp server {0} is {1}",
                                            m_Properties.HostName, m_HomeDir))
                End If
            Else
                'Sftp - Test for Connected state
                If m_SftpClient Is Nothing OrElse m_SftpClient.State = SftpState.Disposed Then
                    m_SftpClient = New Sftp()
                    'Set up for best performance
                    m_SftpClient.Settings.UseLargeBuffers = True
                    m_SftpClient.Settings.DisablePathNormalization = True
                    If (cMELRADEX.cMELRADEXLog.DetailLevel And &H20000) <> 0 Then
                        Dim LogFileName As String = cMELRADEX.cMELRADEXLog.LogFolder & "RebexLog.txt"
                        m_SftpClient.LogWriter = New Rebex.FileLogWriter(LogFileName, Rebex.LogLevel.Debug)
                    End If
                ElseIf m_SftpClient.State = SftpState.Disconnected OrElse m_SftpClient.State = SftpState.Connected Then
                    'Do nothing
                ElseIf m_SftpClient.State = SftpState.Ready Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & "/")
                    End If
                    'Don't know why but I can get an error calling ChangeDirectory after making a folder
                    Try
                        m_SftpClient.ChangeDirectory("/")
                    Catch ex As Exception
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error changing to / - {0}", ex))
                        End If
                    End Try
                    Return
                Else
                    Throw New Exception(String.Format(MELRADEX_Msg(4324), m_SftpClient.State))
                End If

                'If the client is not applying the Http proxy then
                If m_SftpClient.State <> SftpState.Connected Then
                    'If the client is not applying some sort of proxy then ProxyType.None will do the trick
                    If m_Properties.ProxyType <> 0 Then
                        Dim Proxy As New Proxy()
                        With Proxy
                            If String.IsNullOrEmpty(m_Properties.ProxyHostName) Then
                                Throw New Exception(String.Format(MELRADEX_Msg(4202), m_Properties.HostName))
                            End If
                            .Host = m_Properties.ProxyHostName
                            .Port = m_Properties.ProxyPortNumber
                            ' ProxyType is cast to Rebex's generic ProxyType here rather than
                            ' FtpProxyType, so the same stored number is read against a different
                            ' enum for SFTP.
                            .ProxyType = CType(m_Properties.ProxyType, ProxyType)
                            If Not String.IsNullOrEmpty(m_Properties.ProxyUserName) Then
                                .UserName = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.ProxyUserName), 1)
                            End If
                            .Password = m_Properties.ProxyPassword
                            If Not String.IsNullOrEmpty(m_Properties.ProxyPassword) Then
                                .Password = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(m_Properties.ProxyPassword), 2)
                            End If
                        End With
                        m_SftpClient.Proxy = Proxy
                    End If

                    'Connect
                    UnregistersFtpEvents(m_SftpClient)
                    RegisterForSFtpEvents()

                    m_SftpClient.Connect(m_Properties.HostName, m_Properties.PortNumber)

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection to {0} has been established.", m_Properties.HostName))
                    End If
                End If

                'Check to see if a User Name is valid 
                Dim LoginName As String = m_Properties.UserName
                If Not String.IsNullOrEmpty(LoginName) Then
                    LoginName = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(LoginName), 1)
                End If
                Dim LoginPwd As String = m_Properties.UserPassword
                If Not String.IsNullOrEmpty(LoginPwd) Then
                    LoginPwd = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(LoginPwd), 2)
                End If
                ' Login uses the same credential translation as FTP, and it runs for both the
                ' freshly connected and the already Connected cases.
                m_SftpClient.Login(LoginName, LoginPwd)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Login to {0} has completed.", m_Properties.HostName))
                End If

                'Note home directory for later reference
                m_HomeDir = m_SftpClient.GetCurrentDirectory()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Home directory for SFTP server {0} is {1}",
                                                        m_Properties.HostName, m_HomeDir))
                End If
                ' Because this is always True for SFTP, OpenFile's existing-file check always runs
                ' for SFTP writes, and CheckTempPathUse returns early for SFTP.
                m_Properties.UseTempFolder = True  'FTP does not have the concept of delaying a rename, SFTP does.
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e, MELRADEX_Msg(389))
            cMELRADEX.MELRADEX_ErrRaise()
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Probes once per FTP instance whether writing through the temp subfolder works, and records
    ''' the result in m_Properties.UseTempFolder. The probe makes sure the temp folder exists under
    ''' PathToFile, uploads a 5-byte file into it and renames that file up into PathToFile;
    ''' UseTempFolder is set True only if all three steps succeed. The Finally deletes the probe
    ''' file from wherever it ended up. It removes the temp folder only when the probe failed.
    ''' </summary>
    Public Sub CheckTempPathUse(ByVal PathToFile As String)
        Dim RoutineName As String = ModuleName & ".CheckTempPathUse"

        Dim PopCount As Integer
        ' SFTP returns before the Try, so the mutex is neither taken nor released for it.
        If m_Properties.IsSftp = True Then
            Exit Sub
        End If

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            ' Held until the outer Finally, so only one instance at a time runs the probe and
            ' creates or removes temp folders on any server.
            s_LockTempFolder.WaitOne()

            If Not m_HaveCheckedFtpTemp Then
                ' Trailing separators are trimmed so each "/" appended below gives exactly one
                ' separator. For example, "/data/" becomes "/data", and the probe file goes to
                ' "/data/<temp folder>/temp".
                Dim NormalizedFilePath As String = NormalizePath(PathToFile.TrimEnd("\"c).TrimEnd("/"c),
                                                                 m_Properties.FtpPathIsAbsolute)
                Dim TempFolderCreated As Boolean = False
                Dim TempFileCreated As Boolean = False
                ' Starts False and is set True only after the rename proves temp-folder writes
                ' work. A probe that fails part way therefore leaves temp folders unused for this
                ' connection's settings.
                m_Properties.UseTempFolder = False

                Try
                    Try
                        If Not m_FtpClient.DirectoryExists(NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder) Then
                            m_FtpClient.CreateDirectory(NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder)
                            TempFolderCreated = True
                        Else
                            ' The flag is also set when the folder already existed. As a result, a
                            ' failed probe removes a temp folder that was already on the server.
                            TempFolderCreated = True
                        End If

                        If TempFolderCreated Then
                            Dim BytesToSend As Byte() = New Byte() {1, 2, 3, 4, 5}

                            Using Mem As New MemoryStream(BytesToSend)
                                m_FtpClient.PutFile(Mem, NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder & "/temp")
                                TempFileCreated = True
                            End Using

                            ' Renaming from the temp folder into the target folder is the same
                            ' move a temp-folder copy makes at the end, so its success is what
                            ' enables UseTempFolder.
                            m_FtpClient.Rename(NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder & "/temp",
                                               NormalizedFilePath & "/temp")

                            m_Properties.UseTempFolder = True
                        End If
                    Catch ex As Exception
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cannot use temporary directory for Ftp copies on {0}, exception={1}", _
                                m_Properties.HostName, MELRADEXException.MELRADEX_ExceptionMessage(ex)))
                        End If
                        'Not being able to a temp folder is not a problem
                    End Try
                Finally
                    ' Cleanup errors, for example from missing delete rights, are only logged.
                    ' UseTempFolder keeps whatever value the probe gave it.
                    Try
                        If TempFileCreated Then
                            If m_Properties.UseTempFolder Then
                                m_FtpClient.DeleteFile(NormalizedFilePath & "/temp")
                            Else
                                m_FtpClient.DeleteFile(NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder & "/temp")
                            End If
                        End If

                        If TempFolderCreated AndAlso Not m_Properties.UseTempFolder Then
                            m_FtpClient.RemoveDirectory(NormalizedFilePath & "/" & FileIOService.SureSyncTempFolder)
                        End If
                        TempFileCreated = False
                        TempFolderCreated = False
                    Catch ex As Exception
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error deleting temporary files from {0} - {1}, may not have permission to delete files/directories!",
                                                 m_Properties.HostName, MELRADEXException.MELRADEX_ExceptionMessage(ex)))
                        End If
                    End Try
                    ' Marked as checked even when cleanup failed, so the probe is not repeated.
                    m_HaveCheckedFtpTemp = True
                End Try
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
            s_LockTempFolder.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Records the file, the destination and the access mode that PrepareForCopy and CloseFile use
    ''' later; no stream is opened here. For writes with UseTempFolder set, it reports through the
    ''' ByRef arguments the size and time of any file already at FilePath, so the caller can decide
    ''' on resuming. When there is no such file, both arguments keep the values passed in.
    ''' </summary>
    Public Sub OpenFile(ByVal FilePath As MELRADEXPathInfo, ByVal DesiredAccess As AccessFlags,
                         Optional ByVal DestFilePath As MELRADEXPathInfo = Nothing,
                         Optional ByRef FileSize As Long = 0, Optional ByRef FileTime As Long = 0)
        Dim RoutineName As String = ModuleName & ".OpenFile"

        Dim FileCreated As Boolean
        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            ' True when the GENERIC_WRITE bit is set, even if other access bits are combined with
            ' it.
            FileCreated = CBool(DesiredAccess And AccessFlags.GENERIC_WRITE)
            m_DestFilePath = DestFilePath

            Dim ftpPath As String = NormalizePath(FilePath.FullPath, m_Properties.FtpPathIsAbsolute)
            If FileCreated AndAlso m_Properties.UseTempFolder Then
                If Not m_Properties.IsSftp Then
                    Try
                        ' On FTP any failure, including from FileExists, resets FileSize to 0 and
                        ' is otherwise ignored. FileTime is a local file time from ToFileTime.
                        If m_FtpClient.FileExists(ftpPath) Then
                            Try
                                FileSize = m_FtpClient.GetFileLength(ftpPath)
                                FileTime = m_FtpClient.GetFileDateTime(ftpPath).ToFileTime
                            Catch ex As Exception
                                FileSize = 0
                            End Try
                        End If
                    Catch ex As Exception
                        FileSize = 0
                    End Try
                Else
                    ' On SFTP, errors from FileExists propagate, while failures reading the length
                    ' or time reset FileTime to 0.
                    If m_SftpClient.FileExists(ftpPath) Then
                        Try
                            FileSize = m_SftpClient.GetFileLength(ftpPath)
                            FileTime = m_SftpClient.GetFileDateTime(ftpPath).ToFileTime
                        Catch ex As Exception
                            FileTime = 0
                        End Try
                    End If
                End If
            End If

            ' The path and access are stored only after the probe, so an exception leaves the
            ' previous file's values in place.
            m_FilePath = FilePath
            m_FileAccess = DesiredAccess
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the transfer stream for the file recorded by OpenFile, starting at ResumeOffset. Only
    ''' an access value exactly equal to GENERIC_WRITE opens an upload stream; any other value,
    ''' including GENERIC_WRITE combined with other bits, opens a download stream. It makes up to
    ''' three attempts, but only for an FtpException whose message contains "Timeout exceeded". For
    ''' example, timeouts on attempts 1 and 2 are swallowed and retried, and a third timeout is
    ''' rethrown.
    ''' </summary>
    Public Function PrepareForCopy(ByVal ResumeOffset As Long) As Stream
        Dim RoutineName As String = ModuleName & ".PrepareForCopy"

        Dim PopCount As Integer
        Dim ReturnStream As Stream = Nothing
        Dim RetryCount As Integer = 1
        Do
            Try
                ' The push runs on every attempt and is matched by the pop in the Finally of the
                ' same attempt, so retries keep the routine stack balanced.
                PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
                Dim FtpPath As String = NormalizePath(m_FilePath.FullPath, m_Properties.FtpPathIsAbsolute)
                If m_FileAccess = AccessFlags.GENERIC_WRITE Then
                    If m_Properties.IsSftp Then
                        ' SFTP streams are positioned after they open. FTP passes the offset to
                        ' Rebex so the transfer starts there on the server side.
                        m_FileStream = m_SftpClient.GetUploadStream(FtpPath)
                        m_FileStream.Position = ResumeOffset
                    Else
                        m_FileStream = m_FtpClient.GetUploadStream(FtpPath, SeekOrigin.Begin, ResumeOffset)
                    End If
                Else  'Read
                    If m_Properties.IsSftp Then
                        m_FileStream = m_SftpClient.GetDownloadStream(FtpPath)
                        m_FileStream.Position = ResumeOffset
                    Else
                        m_FileStream = m_FtpClient.GetDownloadStream(FtpPath, SeekOrigin.Begin, ResumeOffset)
                    End If
                End If

                ReturnStream = m_FileStream
                Exit Do

            Catch FtpEx As FtpException
                MELRADEX_AssertErrAttach(FtpEx)
                ' Any other FtpException, or any failure on the third attempt, is rethrown at
                ' once.
                If RetryCount >= 3 OrElse Not FtpEx.Message.Contains("Timeout exceeded") Then Throw
            Catch e As Exception
                MELRADEX_AssertErrAttach(e)
                Throw
            Finally
                cMELRADEX.MELRADEX_RoutinePop(PopCount)
            End Try
            RetryCount += 1
        Loop While RetryCount <= 3
        Return ReturnStream
    End Function

    ''' <summary>
    ''' Finishes a transfer started with OpenFile and PrepareForCopy. It closes the stream first. On
    ''' success it deletes any existing destination, renames the written file to m_DestFilePath and,
    ''' when allowed, sets the destination's modified time. On failure it can delete the partial
    ''' file. A successful close needs OpenFile to have been given a DestFilePath.
    ''' </summary>
    Friend Sub CloseFile(ByVal CloseSucces As Boolean, ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem,
                         Optional ByVal DeleteOnClose As Boolean = False, Optional ByVal FileTimeToSet As Long = 0)
        Dim RoutineName As String = ModuleName & ".CloseFile"

        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            ' Nothing was opened by PrepareForCopy, so there is nothing to close or rename.
            If m_FileStream Is Nothing Then Return

            Try
                ' Close finishes the transfer. Its FtpException is rethrown after logging, so no
                ' rename happens over a file that may be incomplete.
                m_FileStream.Close()
            Catch FtpEx As FtpException
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error calling FileStream.Close = {0}", FtpEx))
                End If
                Throw
            End Try

            If CloseSucces Then
                'Don't want to wind up with an invalid path
                If FileExists(m_DestFilePath.FullPath, JobState) Then
                    DeleteFile(m_DestFilePath.FullPath, CopyStats, JobState)
                End If
                If Not RenameFile(m_FilePath.FullPath, m_DestFilePath.FullPath, JobState) Then
                    Throw New Exception(MELRADEX_Msg(5014))
                End If
                Try
                    ' FileTimeToSet is read as a UTC file time, and 0 means the time is left as
                    ' the server set it.
                    If FileTimeToSet <> 0 AndAlso m_Properties.CanSetModTime Then
                        If m_Properties.IsSftp Then
                            m_SftpClient.SetFileDateTime(NormalizePath(m_DestFilePath.FullPath, m_Properties.FtpPathIsAbsolute),
                                                                                DateTime.FromFileTimeUtc(FileTimeToSet))
                        Else
                            m_FtpClient.SetFileDateTime(NormalizePath(m_DestFilePath.FullPath, m_Properties.FtpPathIsAbsolute),
                                                                                DateTime.FromFileTimeUtc(FileTimeToSet))
                        End If
                    End If
                Catch ex As Exception
                    'If a Ftp server does not support file modified time setting, then don't try it again!
                    If Not m_Properties.IsSftp Then
                        m_Properties.CanSetModTime = False
                    End If
                    MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)  'If this doesn't work there is not much to do
                End Try
            Else
                ' On an unsuccessful close the partially written file at m_FilePath is deleted
                ' only when the caller asks, and any error from that delete is ignored.
                If DeleteOnClose Then
                    Try
                        DeleteFile(m_FilePath.FullPath, CopyStats, JobState) 'We don't care if this doesn't work!
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures FolderPath exists on the server by connecting and delegating to MakeNestedDirs.
    ''' Empty strings are passed to Connect as the server names, so no per-server bandwidth limit is
    ''' looked up here. An FtpException with reply code 521, or one whose message contains "already
    ''' exists", is treated as success.
    ''' </summary>
    Friend Sub CreateFolder(ByVal FolderPath As String, ByVal RootPathLength As Integer, ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem)
        Dim RoutineName As String = ModuleName & ".CreateFolder"

        Dim PopCount As Integer

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            'Test for super trivial case
            If String.IsNullOrEmpty(FolderPath) Then
                Throw New ArgumentException(MELRADEX_Msg(5015))
            End If

            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            Dim dummy1 As Boolean
            Dim dummy2 As Boolean
            MakeNestedDirs(FolderPath, RootPathLength, dummy1, dummy2, CopyStats, JobState)
        Catch FtpEx As FtpException
            'Superfluous/unnecessary trivial errors
            If (FtpEx.Response.Code <> 521) AndAlso (Not FtpEx.Message.ToLower.Contains("already exists")) Then
                MELRADEX_AssertErrAttach(FtpEx)
                Throw
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the file is missing and also when any error occurs: the exception is
    ''' attached to the error context but not rethrown, unlike most methods here.
    ''' </summary>
    Friend Function FileExists(ByVal FilePath As String, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".FileExists"

        Dim PopCount As Integer
        Dim FtpPath As String = ""
        Dim ReturnValue As Boolean = False

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            FtpPath = NormalizePath(FilePath, m_Properties.FtpPathIsAbsolute)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            If Not m_Properties.IsSftp Then
                ReturnValue = m_FtpClient.FileExists(FtpPath)
            Else
                ReturnValue = m_SftpClient.FileExists(FtpPath)
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' An empty normalized path stands for the root and counts as existing without asking the
    ''' server. Errors are rethrown.
    ''' </summary>
    Friend Function FolderExists(ByVal FolderPath As String, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".FolderExists"

        Dim PopCount As Integer
        Dim ReturnValue As Boolean = False

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            Dim FtpPath As String = NormalizePath(FolderPath, m_Properties.FtpPathIsAbsolute)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            If String.IsNullOrEmpty(FtpPath) Then
                ReturnValue = True
            ElseIf Not m_Properties.IsSftp Then
                ReturnValue = m_FtpClient.DirectoryExists(FtpPath)
            Else
                ReturnValue = m_SftpClient.DirectoryExists(FtpPath)
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Counts the file in CopyStats.NumFiles only after the server delete succeeds. CloseFile and
    ''' DeleteFolderContents also go through this method, so their deletes are counted too.
    ''' </summary>
    Friend Sub DeleteFile(ByVal FilePath As String, ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem)
        Dim RoutineName As String = ModuleName & ".DeleteFile"

        Dim PopCount As Integer

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            Dim FtpPath As String = NormalizePath(FilePath, m_Properties.FtpPathIsAbsolute)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            If Not m_Properties.IsSftp Then
                m_FtpClient.DeleteFile(FtpPath)
            Else
                m_SftpClient.DeleteFile(FtpPath)
            End If
            CopyStats.NumFiles += 1
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a directory and returns True, or throws. With DeleteContents False, only the temp
    ''' subfolder is cleared out first. With True, every entry is deleted recursively. It holds
    ''' s_LockTempFolder throughout, and nested calls on the same thread take it again without
    ''' blocking.
    ''' </summary>
    Friend Function RemoveDirectory(ByVal DirectoryPath As String, ByVal DeleteContents As Boolean,
                                    ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".RemoveDirectory"

        Dim PopCount As Integer
        Dim SuccessStatus As Boolean = False

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            s_LockTempFolder.WaitOne()

            Dim FtpPath As String = NormalizePath(DirectoryPath, m_Properties.FtpPathIsAbsolute)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            ' The inverted flag becomes DeleteFolderContents' OnlyTempFolder argument.
            DeleteFolderContents(FtpPath, CopyStats, Not DeleteContents, JobState)
            If Not m_Properties.IsSftp Then
                m_FtpClient.RemoveDirectory(FtpPath)
            Else
                m_SftpClient.RemoveDirectory(FtpPath)
            End If
            CopyStats.NumFolders += 1
            SuccessStatus = True
        Catch e As Exception
            cMELRADEX.MELRADEX_ErrAttach(, , , , , , , , e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
            s_LockTempFolder.ReleaseMutex()
        End Try
        Return SuccessStatus
    End Function

    ''' <summary>
    ''' Both paths are normalized the same way, then renamed on the server. The method returns True
    ''' on success and throws otherwise, so it does not return False to callers.
    ''' </summary>
    Friend Function RenameFile(ByVal ExistingFileName As String, ByVal NewFileName As String,
                               ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".RenameFile"

        Dim PopCount As Integer
        Dim SuccessStatus As Boolean = False

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            Dim ExistingFtpPath As String = NormalizePath(ExistingFileName, m_Properties.FtpPathIsAbsolute)
            Dim NewFtpPathName As String = NormalizePath(NewFileName, m_Properties.FtpPathIsAbsolute)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            If Not m_Properties.IsSftp Then
                m_FtpClient.Rename(ExistingFtpPath, NewFtpPathName)
            Else
                m_SftpClient.Rename(ExistingFtpPath, NewFtpPathName)
            End If
            SuccessStatus = True
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
        Return SuccessStatus
    End Function

    ''' <summary>
    ''' Deletes the entries in FtpPath, or only the temp subfolder when OnlyTempFolder is set. It
    ''' returns True, or returns False without error when the folder does not exist. It saves the
    ''' current directory, changes into the target ("/" when FtpPath is empty), takes one listing,
    ''' deletes from it and changes back. FtpPath is expected to be normalized already.
    ''' </summary>
    Private Function DeleteFolderContents(ByVal FtpPath As String, ByVal CopyStats As CopyStats,
                                          ByVal OnlyTempFolder As Boolean, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".DeleteFolderContents"

        Dim currentDir As String = ""
        Dim PopCount As Integer
        Dim SuccessStatus As Boolean = False

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            'Save the current Folder and go to it
            If Not m_Properties.IsSftp Then
                currentDir = m_FtpClient.GetCurrentDirectory
                If Len(FtpPath) = 0 OrElse m_FtpClient.DirectoryExists(FtpPath) Then
                    If Len(FtpPath) = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & "/")
                        End If
                        m_FtpClient.ChangeDirectory("/")
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & FtpPath)
                        End If
                        m_FtpClient.ChangeDirectory(FtpPath)
                    End If
                    Dim ftpFiles As FtpList = m_FtpClient.GetList()
                    ' The FTP branch goes through RemoveDirectory and DeleteFile, which call
                    ' Connect and normalize the path again. For FTP, renormalizing an already
                    ' relative path changes nothing, and the final ChangeDirectory restores the
                    ' saved folder after those nested calls move it.
                    For Each ftpItem As FtpItem In ftpFiles
                        ' With OnlyTempFolder set, only an entry named like the temp folder is
                        ' touched. That entry's own contents are then deleted in full.
                        If Not OnlyTempFolder OrElse ftpItem.Name = FileIOService.SureSyncTempFolder Then
                            If ftpItem.IsDirectory Then
                                RemoveDirectory(FtpPath & "/" & ftpItem.Name, True, CopyStats, JobState)
                            Else
                                DeleteFile(FtpPath & "/" & ftpItem.Name, CopyStats, JobState)
                            End If
                        End If
                    Next

                    SuccessStatus = True
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & currentDir)
                    End If
                    m_FtpClient.ChangeDirectory(currentDir)
                End If
            Else
                currentDir = m_SftpClient.GetCurrentDirectory
                If Len(FtpPath) = 0 OrElse m_SftpClient.DirectoryExists(FtpPath) Then
                    If Len(FtpPath) = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & "/")
                        End If
                        m_SftpClient.ChangeDirectory("/")
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & FtpPath)
                        End If
                        m_SftpClient.ChangeDirectory(FtpPath)
                    End If
                    Dim ftpFiles As SftpItemCollection = m_SftpClient.GetList()
                    ' The SFTP branch calls the client directly instead of DeleteFile and
                    ' RemoveDirectory. This keeps the already normalized path from going through
                    ' NormalizePath a second time, which for relative SFTP paths would prepend
                    ' m_HomeDir again. Counters are updated here for the same reason.
                    For Each ftpItem As SftpItem In ftpFiles
                        If Not OnlyTempFolder OrElse ftpItem.Name = FileIOService.SureSyncTempFolder Then
                            If ftpItem.IsDirectory Then
                                DeleteFolderContents(FtpPath & "/" & ftpItem.Name, CopyStats, False, JobState)
                                m_SftpClient.RemoveDirectory(FtpPath & "/" & ftpItem.Name)
                                CopyStats.NumFolders += 1
                            Else
                                m_SftpClient.DeleteFile(FtpPath & "/" & ftpItem.Name)
                                CopyStats.NumFiles += 1
                            End If
                        End If
                    Next

                    SuccessStatus = True
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & currentDir)
                    End If
                    m_SftpClient.ChangeDirectory(currentDir)
                End If
            End If
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
        Return SuccessStatus
    End Function

    ''' <summary>
    ''' Creates FolderPath and any missing parents, one level at a time, while holding LockMakeDirs.
    ''' It strips the FTP root, ensures a leading "/" and returns True at once if the whole path
    ''' exists. Otherwise it walks up through parents until one exists, or until the path is no
    ''' longer than RootPathLength. It then creates each missing segment downward and counts it in
    ''' CopyStats.NumFolders. The FolderCreated and TempFolderCreated arguments are not assigned
    ''' here.
    ''' </summary>
    Friend Function MakeNestedDirs(ByVal FolderPath As String, ByVal RootPathLength As Integer,
                      ByRef FolderCreated As Boolean, ByRef TempFolderCreated As Boolean,
                      ByVal CopyStats As CopyStats, ByVal JobState As JobStateItem) As Boolean
        Dim RoutineName As String = ModuleName & ".MakeNestedDirs"

        Dim Path As String = ""
        Dim FtpPath As String = ""
        Dim SuccessStatus As Boolean = False

        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            LockMakeDirs.WaitOne()

            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)

            'Strip off the Ftp root name if we were passed one!
            FtpPath = StripFtpRoot(FolderPath)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MakeNestedDirs called for path {0}", FtpPath))
            End If

            'We need a folder name on the end of the string otherwise we try to create the whole darn thing
            FtpPath = cMELRADEX.MELRADEX_NoBackslashAtEnd(FtpPath)
            ' Paths are made to start with "/" so the parent walk below always ends in an empty
            ' string or at the root.
            If Not FtpPath.StartsWith("/") Then
                FtpPath = "/" & FtpPath
            End If
            'See if we already have the entire path on the server
            If FolderExists(FtpPath, JobState) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Folder {0} already exists.", FtpPath))
                End If
                SuccessStatus = True  'Success
                Return SuccessStatus
            End If

            Path = FtpPath
            Dim StartFound As Boolean = False
            'Back the path up until we find a best match on the server with what we need to create
            Do
                ' If the walk stops at an existing "/a" for a target of "/a/b/c", Remains becomes
                ' "b/c" and creation starts from "/a/".
                Path = cMELRADEX.MELRADEX_GetDirFromPath(Path)
                If String.IsNullOrEmpty(Path) Then  'Empty path, so we are done
                    StartFound = True
                    Exit Do
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Checking folder: {0}", Path))
                    End If
                    If FolderExists(Path, JobState) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Folder '{0}' already exists.", Path))
                        End If
                        StartFound = True
                        Exit Do
                    End If
                End If
            Loop While Len(Path) > RootPathLength
            ' When no existing starting folder was found, the error is attached without being
            ' thrown, and the method returns False after releasing the mutex.
            If Not StartFound Then  'We'll never find a match
                'We are shy of our root so start with one and start adding folders
                'Could happen with command line copy/move request
                cMELRADEX.MELRADEX_ErrAttach(0, MELRADEX_Msg(5016), True, False, 3)
            Else
                'Now start at this point in the path and create folders until we have
                'recreated the needed path
                'Note the MakeDir routine will automatically create a path for you, but you
                'don't get the name of the created folders so we go through this several step
                'process
                Dim Remains As String = Right(FtpPath, Len(FtpPath) - Len(Path) - 1)
                Path = cMELRADEX.MELRADEX_BackslashAtEnd(Path, "/")
                Dim pos As Integer
                ' Each pass appends one segment to Path. Continuing the example, Path becomes
                ' "/a/b/" and then "/a/b/c/", and each is created in turn.
                While Len(Remains) <> 0       ' Loop until out of search path
                    pos = InStr(Remains, "/")    ' Look for the first backslash
                    If pos = 0 Then                   ' If none found,
                        Path = Path & Remains & "/"         ' add what remains from first backslash
                        Remains = ""                 ' Remove everything, as the loop is done
                    Else                              ' If any backslash was found
                        Path = Path & Left(Remains, pos)    ' Append up to and including backslash
                        Remains = Right(Remains, Len(Remains) - pos)    'Strip everything up to the backslash, which is added in the line above
                    End If
                    ' Clears the error context before each creation, so a failure reported below
                    ' is about this folder alone.
                    cMELRADEX.MELRADEX_ErrClear()

                    'Make the folder
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Creating folder: {0}", Path))
                    End If
                    Dim FolderMade As String

                    'Make the folder
                    Try
                        FolderMade = ""
                        If Not m_Properties.IsSftp Then
                            FolderMade = m_FtpClient.CreateDirectory(NormalizePath(Path, m_Properties.FtpPathIsAbsolute))
                        Else
                            FolderMade = m_SftpClient.CreateDirectory(NormalizePath(Path, m_Properties.FtpPathIsAbsolute))
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created folder {0}", FolderMade))

                        End If
                    Catch FtpEx As Exception
                        Dim AlreadyExists As Boolean = False
                        Try
                            If Not m_Properties.IsSftp Then
                                AlreadyExists = m_FtpClient.DirectoryExists(NormalizePath(Path, m_Properties.FtpPathIsAbsolute))
                            Else
                                AlreadyExists = m_SftpClient.DirectoryExists(NormalizePath(Path, m_Properties.FtpPathIsAbsolute))
                            End If
                            If Not AlreadyExists Then
                                Throw New MELRADEXException(String.Format("Error creating folder {0}", Path), FtpEx)
                            End If
                            Continue While
                        Catch ex As Exception
                            Throw New MELRADEXException(String.Format("Error creating folder {0}", Path), FtpEx)
                        End Try
                    End Try
                    ' Only folders this call created are counted.
                    CopyStats.NumFolders += 1
                End While
                SuccessStatus = True
            End If
        Catch EX As Exception
            cMELRADEX.MELRADEX_ErrAttach(, , , , , , , , EX)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
            LockMakeDirs.ReleaseMutex()
        End Try

        Return SuccessStatus
    End Function

    ''' <summary>
    ''' Starts a listing of FindData.SearchPath on the server and hands part of it to FillFindData.
    ''' A folder that does not exist returns with the queue untouched. The full listing stays in
    ''' m_FtpFileList or m_SftpFileList, so later FillFindData calls can continue from where this
    ''' one stopped. On any error the client is disconnected. It is then no longer Ready, so
    ''' ReleaseFTPConnection disposes it instead of pooling it, and the next Connect logs in again.
    ''' </summary>
    Friend Sub EnumerateFolder(ByVal FindData As MELRADEXFindData,
                               ByVal DataMembersQueue As Queue(Of MELRADEXFindDataMember),
                               ByRef BuffBytesAvailable As Integer,
                               ByVal JobState As JobStateItem)
        Dim RoutineName As String = ModuleName & ".EnumerateFolder"

        Dim PopCount As Integer
        Dim NormalizedFolder As String = String.Empty

        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            Dim CredentialUserName As String = ""
            Dim CredentialPassword As String = ""
            Connect(JobState, CredentialUserName, CredentialPassword)
            ' Trailing separators are removed before normalizing. IsSftp and absoluteness are
            ' taken from FindData.FtpProperties here, but NormalizePath itself still uses
            ' m_Properties and m_HomeDir.
            NormalizedFolder = NormalizePath(FindData.SearchPath.Directory.TrimEnd("\"c).TrimEnd("/"c), FindData.FtpProperties.FtpPathIsAbsolute)
            m_SearchString = FindData.SearchPath.FileNameAndExt
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Enumerating folder={0}, Search={1}", NormalizedFolder, m_SearchString))
            End If
            If Not FindData.FtpProperties.IsSftp Then
                If Len(NormalizedFolder) > 0 Then
                    'If the folder doesn't exist on the Server, then just exit!
                    If Not m_FtpClient.DirectoryExists(NormalizedFolder) Then
                        Return
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & NormalizedFolder)
                    End If
                    m_FtpClient.ChangeDirectory(NormalizedFolder)
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & "/")
                    End If
                    m_FtpClient.ChangeDirectory("/")
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Current folder: " & m_FtpClient.GetCurrentDirectory())
                End If

                ' FTP fetches the whole folder, and the mask is applied later in FillFindData.
                m_FtpFileList = m_FtpClient.GetList()
                If m_FtpFileList.Count = 0 Then
                    Return
                End If
                FillFindData(FindData, DataMembersQueue, BuffBytesAvailable)
            Else
                If Len(NormalizedFolder) > 0 Then
                    'If the folder doesn't exist on the Server, then just exit!
                    If Not m_SftpClient.DirectoryExists(NormalizedFolder) Then
                        Return
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & NormalizedFolder)
                    End If
                    m_SftpClient.ChangeDirectory(NormalizedFolder)
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Changing to folder: " & "/")
                    End If
                    m_SftpClient.ChangeDirectory("/")
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Current folder: " & m_SftpClient.GetCurrentDirectory())
                End If
                'Change to only request names and attributes
                'NOTE!!! We suddenly need permission read for the file system object for this to work!!
                If Len(m_SearchString) = 0 Then
                    m_SftpFileList = m_SftpClient.GetList()
                Else
                    m_SftpFileList = m_SftpClient.GetList(m_SearchString)
                End If
                If m_SftpFileList.Count = 0 Then
                    Return
                End If
                FillFindData(FindData, DataMembersQueue, BuffBytesAvailable)
            End If
        Catch e As Exception
            Dim FunctionException As New MELRADEXException(cMELRADEX, MELRADEXCommon.EventSeverity.esError,
                MELRADEXCommon.EventCategory.ecFileSystem,
                String.Format("Ftp error returned enumerating folder {0}", NormalizedFolder),
                0, e.StackTrace, e)
            ' Disconnect errors are ignored, so the caller sees the enumeration error rather than
            ' a secondary one.
            Try
                'Force a disconnect
                If Not m_FtpClient Is Nothing Then
                    m_FtpClient.Disconnect()
                ElseIf Not m_SftpClient Is Nothing Then
                    m_SftpClient.Disconnect()
                End If
            Catch ex As Exception
            End Try
            Throw FunctionException
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    ''' <summary>
    ''' Drains the pending listing from its front into DataMembersQueue. It stops when the byte
    ''' budget in BuffBytesAvailable drops to 0 or below, when two minutes have passed, or when the
    ''' listing is empty. Each queued entry is charged CInt(ClassSize * 1.3). With ClassSize 100 and
    ''' a budget of 500, the budget goes 500, 370, 240, 110, -20, so four entries are queued.
    ''' Entries rejected by the mask are removed without being charged.
    ''' </summary>
    Public Sub FillFindData(ByVal FindData As MELRADEXFindData,
                            ByVal DataMembersQueue As Queue(Of MELRADEXFindDataMember),
                            ByRef BuffBytesAvailable As Integer)
        Dim RoutineName As String = ModuleName & ".FillFindData"

        ' The deadline is checked only between entries, so a call can run slightly past two
        ' minutes.
        Dim expiredTime As DateTime = DateTime.UtcNow.AddMinutes(2)
        Dim PopCount As Integer
        Try
            PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
            Dim FindDataMember As MELRADEXFindDataMember = Nothing
            While BuffBytesAvailable > 0 AndAlso
                    DateTime.Compare(DateTime.UtcNow, expiredTime) < 0 'Fill the queue, this could take a couple of minutes
                'No ftp extension to support CRC / MD-5/ SHA-1 signatures so we will have to open a file stream
                'and compute them ourselves.  USE THE FileCatalyst DLL from now on!!!
                If FindData.FtpProperties.IsSftp Then
                    If m_SftpFileList Is Nothing OrElse m_SftpFileList.Count = 0 Then
                        Exit While
                    End If

                    'Move to the next item in our enumeration
                    Dim ftpFile As SftpItem
                    ' Removing item 0 each time makes the listing itself the cursor, so a later
                    ' call resumes with the next unread entry.
                    ftpFile = m_SftpFileList(0)
                    m_SftpFileList.RemoveAt(0)
                    'Don't produce data not selected by the mask
                    If (Len(m_SearchString) > 0) AndAlso (Not ftpFile.Name Like m_SearchString) Then
                        Continue While
                    End If

                    'Now fill in the finddata structure items
                    FindDataMember = New MELRADEXFindDataMember
                    With FindDataMember
                        .FileName = ftpFile.Name
                        ' Directories and plain files map to the matching attribute, and any other
                        ' item type gets None.
                        If ftpFile.IsDirectory Then
                            .dwFileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY
                        ElseIf ftpFile.IsFile Then
                            .dwFileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                        Else
                            .dwFileAttributes = WinAPIs.FileAttributes.None
                        End If
                        ' SFTP creation time is taken from the modified time. Last access time is
                        ' used only when the server supplied it, and is 0 otherwise.
                        .ftCreationTime = ftpFile.Modified.ToFileTimeUtc
                        .ftLastAccessTime = 0
                        If ftpFile.LastAccessTime.HasValue Then
                            .ftLastAccessTime = ftpFile.LastAccessTime.Value.ToFileTimeUtc
                        End If
                        .ftLastWriteTime = ftpFile.Modified.ToFileTimeUtc
                        .FileSize = ftpFile.Length
                    End With
                Else  'Ftp
                    'Move to the next item in our enumeration
                    If m_FtpFileList Is Nothing OrElse m_FtpFileList.Count = 0 Then
                        Exit While
                    End If

                    Dim ftpFile As FtpItem
                    ftpFile = m_FtpFileList(0)
                    m_FtpFileList.RemoveAt(0)
                    'Don't produce data not selected by the mask
                    If (Len(m_SearchString) > 0) AndAlso (Not ftpFile.Name Like m_SearchString) Then
                        Continue While
                    End If

                    'Now fill in the finddata structure items
                    FindDataMember = New MELRADEXFindDataMember
                    With FindDataMember
                        .FileName = ftpFile.Name
                        If ftpFile.IsDirectory Then
                            .dwFileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY
                        ElseIf ftpFile.IsFile Then
                            .dwFileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                        Else
                            .dwFileAttributes = WinAPIs.FileAttributes.None
                        End If
                        ' FTP listings give only a modified time, so all three file times use it.
                        .ftCreationTime = ftpFile.Modified.ToFileTimeUtc
                        .ftLastAccessTime = ftpFile.Modified.ToFileTimeUtc
                        .ftLastWriteTime = ftpFile.Modified.ToFileTimeUtc
                        .FileSize = ftpFile.Length
                    End With
                End If
                DataMembersQueue.Enqueue(FindDataMember)
                ' The budget can go negative on the last entry, because it is checked only before
                ' an entry is taken.
                BuffBytesAvailable -= CInt(FindDataMember.ClassSize * 1.3)
            End While
        Catch e As Exception
            MELRADEX_AssertErrAttach(e)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopCount)
        End Try
    End Sub

    'Does not modify the path passed, just returns a copy with the Ftp Root stripped of if possible
    Private Function StripFtpRoot(ByVal Path As String) As String
        Dim ReturnPath As String

        If LCase(Left(Path, 6)) = "ftp://" Then
            ReturnPath = Mid(Path, 7)
        Else
            ReturnPath = Path
        End If
        If Not String.IsNullOrEmpty(m_Properties.HostName) AndAlso
                LCase(Left(ReturnPath, Len(m_Properties.HostName))) = LCase(m_Properties.HostName) Then
            If Len(ReturnPath) > Len(m_Properties.HostName) Then
                ReturnPath = Mid(ReturnPath, Len(m_Properties.HostName) + 1)
            Else
                ReturnPath = "/"
            End If
        End If
        ReturnPath = ReturnPath.Replace("\", "/")
        Return ReturnPath
    End Function

    'Returns a copy of the path with the Ftp Root stripped off if possible, adjusted for relative paths
    Private Function NormalizePath(ByVal FilePath As String, ByVal PathIsAbsolute As Boolean) As String
        Dim RetPath As String = StripFtpRoot(FilePath)
        ' Absolute paths are returned as StripFtpRoot left them. Relative SFTP paths are joined to
        ' m_HomeDir with exactly one slash between them: home "/home/u" or "/home/u/" with "/data"
        ' both give "/home/u/data".
        If Not PathIsAbsolute Then
            If m_Properties.IsSftp Then
                If m_HomeDir.EndsWith("/") AndAlso RetPath.StartsWith("/") Then
                    RetPath = m_HomeDir & RetPath.Substring(1)
                Else
                    RetPath = m_HomeDir & RetPath
                End If
            Else
                ' Relative FTP paths lose their leading slash, so the server resolves them against
                ' the current folder, which Connect resets to m_HomeDir.
                If RetPath.StartsWith("/") Then
                    RetPath = RetPath.Substring(1)
                End If
            End If
        End If
        Return RetPath
    End Function

    ''' <summary>
    ''' The progress handler is always attached. The logging handlers are attached only if logging
    ''' is active at that moment, so turning logging on later does not add them to a client that is
    ''' already connected.
    ''' </summary>
    Private Sub RegisterForSFtpEvents()
        With m_SftpClient
            AddHandler .TransferProgressChanged, AddressOf SFtpClient_TransferProgress
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                AddHandler .CommandSent, AddressOf SFtpClient_CommandSent
                AddHandler .ResponseRead, AddressOf SFtpClient_ResponseRead
                AddHandler .StateChanged, AddressOf SFtpClient_StateChanged
            End If
        End With
    End Sub

    ''' <summary>
    ''' Mirrors RegisterForSFtpEvents using the current LogIsActive. If logging changed since
    ''' registration, the logging handlers may not be removed, and RemoveHandler of one never added
    ''' has no effect.
    ''' </summary>
    Private Sub UnregistersFtpEvents(ByVal sFtpClient As Sftp)
        With sFtpClient
            RemoveHandler .TransferProgressChanged, AddressOf SFtpClient_TransferProgress
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                RemoveHandler .CommandSent, AddressOf SFtpClient_CommandSent
                RemoveHandler .ResponseRead, AddressOf SFtpClient_ResponseRead
                RemoveHandler .StateChanged, AddressOf SFtpClient_StateChanged
            End If
        End With
    End Sub

    Private Sub SFtpClient_CommandSent(ByVal sender As Object, ByVal e As SftpCommandSentEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Command Sent: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Command))
        End If
    End Sub

    Private Sub SFtpClient_ResponseRead(ByVal sender As Object, ByVal e As SftpResponseReadEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Response Read: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Response))
        End If
    End Sub

    Private Sub SFtpClient_StateChanged(ByVal sender As Object, ByVal e As SftpStateChangedEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Sftp Connection state changed from {1} to {2}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.OldState, e.NewState))
        End If
    End Sub

    ''' <summary>
    ''' Keeps m_BytesTransferred current for the transfer in progress, and logs progress only when
    ''' logging is active.
    ''' </summary>
    Private Sub SFtpClient_TransferProgress(ByVal sender As Object, ByVal e As SftpTransferProgressChangedEventArgs)
        m_BytesTransferred = e.BytesTransferred
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Transfer Progress: {1:n0} of {2:n0} Bytes Transferred, {3:n0} Bytes since last event",
                                                   New Object() {IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName),
                                                    e.BytesTransferred, e.BytesTotal, e.BytesSinceLastEvent}))
        End If
    End Sub


    ''' <summary>
    ''' Same rules as RegisterForSFtpEvents: progress is always tracked, and logging handlers depend
    ''' on LogIsActive at registration time.
    ''' </summary>
    Private Sub RegisterForFtpEvents()
        With m_FtpClient
            AddHandler .TransferProgressChanged, AddressOf FtpClient_TransferProgress
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                AddHandler .CommandSent, AddressOf FtpClient_CommandSent
                AddHandler .ResponseRead, AddressOf FtpClient_ResponseRead
                AddHandler .StateChanged, AddressOf FtpClient_StateChanged
            End If
        End With
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterForFtpEvents, called before each registration in Connect.
    ''' </summary>
    Private Sub UnregisterFtpEvents(ByVal ftpClient As Ftp)
        With ftpClient
            RemoveHandler .TransferProgressChanged, AddressOf FtpClient_TransferProgress
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                RemoveHandler .CommandSent, AddressOf FtpClient_CommandSent
                RemoveHandler .ResponseRead, AddressOf FtpClient_ResponseRead
                RemoveHandler .StateChanged, AddressOf FtpClient_StateChanged
            End If
        End With
    End Sub

    Private Sub FtpClient_CommandSent(ByVal sender As Object, ByVal e As FtpCommandSentEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Command Sent: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Command))
        End If
        ' The command is recorded whether or not logging is active.
        m_LastCommandSent = e.Command
    End Sub

    Private Sub FtpClient_ResponseRead(ByVal sender As Object, ByVal e As FtpResponseReadEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Response Read: {1}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.Response))
        End If
    End Sub

    Private Sub FtpClient_StateChanged(ByVal sender As Object, ByVal e As FtpStateChangedEventArgs)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, FTP Connection state changed from {1} to {2}", IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.OldState, e.NewState))
        End If
    End Sub


    Private Sub FtpClient_TransferProgress(ByVal sender As Object, ByVal e As FtpTransferProgressChangedEventArgs)
        m_BytesTransferred = e.BytesTransferred
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Host: {0}, Transfer Progress: {1:n0} of {2:n0} Bytes Transferred, {3:n0} Bytes since last event",
                                                  IIf(m_Properties Is Nothing, "Unknown", m_Properties.HostName), e.BytesTransferred, e.BytesTotal, e.BytesSinceLastEvent))
        End If
    End Sub

    ''' <summary>
    ''' Process-wide handler for Rebex's FtpItem.ItemParse that builds an item for tab-separated
    ''' listing lines Rebex left unparsed. Lines that already produced a named item, and empty
    ''' lines, are left alone. The last tab field is read as "size date time name". For example,
    ''' "1024 D T my file.txt" gives size 1024, "D T " as the date text and the name "my file.txt".
    ''' A raw line starting with "d" becomes a directory. Exceptions are attached and not rethrown
    ''' from the handler.
    ''' </summary>
    Private Shared Sub FileCatalystItemParser(sender As Object, e As FtpItemParseEventArgs)
        Try
            ' One handler serves every connection in the process, so parsing is serialized under a
            ' Shared lock.
            SyncLock RebexParserLock
                'We should not expect the formats from an SSL enabled version of FileCatalyst. 
                If (Not e.Item Is Nothing AndAlso Not String.IsNullOrEmpty(e.Item.Name)) OrElse
                    String.IsNullOrEmpty(e.RawLine) Then
                    Return
                End If

                ' taking FileCatalyst account into consideration...
                Dim rawItems As String() = e.RawLine.Split(vbTab.ToCharArray())
                ' Lines with fewer than four tab-separated fields are left for Rebex's own
                ' handling.
                If rawItems.Length < 4 Then
                    Return
                End If

                Dim lastItem As String = Trim(rawItems.Last())
                Dim sizeEndPos As Integer = lastItem.IndexOf(" "c)
                Dim size As Long
                ' A failed TryParse leaves size at 0 or modified at its default value. A last
                ' field with no space makes Substring throw, and the outer Catch handles that.
                Long.TryParse(lastItem.Substring(0, sizeEndPos), size)
                Dim dateEndPos As Integer = lastItem.IndexOf(" "c, sizeEndPos + 1)
                dateEndPos = lastItem.IndexOf(" "c, dateEndPos + 1)
                Dim modified As DateTime
                ' The date text includes the trailing space before the name. DateTime.TryParse
                ' accepts surrounding whitespace.
                DateTime.TryParse(lastItem.Substring(sizeEndPos + 1, dateEndPos - sizeEndPos), modified)
                Dim name As String = lastItem.Substring(dateEndPos + 1)

                Dim itemType As FtpItemType = Rebex.Net.FtpItemType.File
                If e.RawLine.StartsWith("d") Then
                    itemType = Rebex.Net.FtpItemType.Directory
                End If

                e.Item = New FtpItem(name, size, itemType, modified, Nothing)
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the most restrictive nonzero limit from five sources: the profile's TargetTransferRate
    ''' divided by 8 (integer division), the system-wide limit, the source and destination servers'
    ''' limits, and the job's PeakBandwidth. Zero means no limit at each level and never overrides a
    ''' nonzero value. For example, a rate of 8000 gives 1000, a zero system limit is skipped, a
    ''' source limit of 600 wins, and a peak of 800 is not lower, so the result is 600.
    ''' </summary>
    Friend Shared Function TargetBandWidth(ByVal FTPProperties As MELRADEXFtpProperties, ByVal JobState As JobStateItem,
                                ByVal SourceServerName As String, ByVal DestServerName As String) As Integer
        Dim CopyBandwicth As Integer = FTPProperties.TargetTransferRate \ 8
        'Check to see if SystemLimit is in effect. If it is and it is less than the LimitBytesPerMs of this
        'sharing profile than we need to use it
        If FileIOService.cFileIOService.ServiceSet.SystemLimitBytesPerMS <> 0 Then
            If CopyBandwicth = 0 OrElse FileIOService.cFileIOService.ServiceSet.SystemLimitBytesPerMS < CopyBandwicth Then
                CopyBandwicth = CInt(FileIOService.cFileIOService.ServiceSet.SystemLimitBytesPerMS)
            End If
        End If
        'If there is a source server that is local to the Ftp client being used, then see if there is a bandwidth limit
        'associated with it.  If it has limit of zero, then it is non functioning and not contactable as of yet.
        If Len(SourceServerName) > 0 Then
            Dim SourceServerItem As ComServiceItem
            SourceServerItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(SourceServerName)
            ' A server that is not found, or that reports a zero limit, adds no restriction.
            If Not SourceServerItem Is Nothing AndAlso SourceServerItem.LimitBytesPerMS <> 0 Then
                If CopyBandwicth = 0 OrElse SourceServerItem.LimitBytesPerMS < CopyBandwicth Then
                    CopyBandwicth = CInt(SourceServerItem.LimitBytesPerMS)
                End If
            End If
        End If
        If Len(DestServerName) > 0 Then
            Dim DestServerItem As ComServiceItem
            DestServerItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(DestServerName)
            If Not DestServerItem Is Nothing AndAlso DestServerItem.LimitBytesPerMS <> 0 Then
                If CopyBandwicth = 0 OrElse DestServerItem.LimitBytesPerMS < CopyBandwicth Then
                    CopyBandwicth = CInt(DestServerItem.LimitBytesPerMS)
                End If
            End If
        End If
        If JobState.PeakBandwidth <> 0 Then
            If CopyBandwicth = 0 OrElse JobState.PeakBandwidth < CopyBandwicth Then
                CopyBandwicth = JobState.PeakBandwidth
            End If
        End If
        Return CopyBandwicth
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim RoutineName As String = ModuleName & ".Dispose"

        Dim PopCount As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    PopCount = cMELRADEX.MELRADEX_RoutinePush(RoutineName)
                    ' When both clients exist, this block handles only the FTP client. The SFTP
                    ' client is then disposed by the later check without a Disconnect call.
                    If Not m_FtpClient Is Nothing Then
                        m_FtpClient.Disconnect()
                        m_FtpClient.Dispose()
                        m_FtpClient = Nothing
                    ElseIf Not m_SftpClient Is Nothing AndAlso Not m_SftpClient Is Nothing Then
                        m_SftpClient.Disconnect()
                        m_SftpClient.Dispose()
                        m_SftpClient = Nothing
                    End If
                    If Not m_SftpFileList Is Nothing Then
                        m_SftpFileList.Clear()
                        m_SftpFileList = Nothing
                    End If
                    If Not m_FtpFileList Is Nothing Then
                        m_FtpFileList.Clear()
                        m_FtpFileList = Nothing
                    End If
                    If Not m_FtpClient Is Nothing Then
                        m_FtpClient.Dispose()
                        m_FtpClient = Nothing
                    End If
                    If Not m_SftpClient Is Nothing Then
                        m_SftpClient.Dispose()
                        m_SftpClient = Nothing
                    End If
                    If Not m_FileStream Is Nothing Then
                        m_FileStream.Dispose()
                        m_FileStream = Nothing
                    End If
                    m_Properties = Nothing
                    m_TlsParameter = Nothing
                    m_FilePath = Nothing
                    m_DestFilePath = Nothing
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    Throw
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(PopCount)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
