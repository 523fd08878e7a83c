' Stand-in for Rebex's SFTP client, which can't be had here: the members the file I/O service calls, handed
' on to the served SSH.NET. Connect notes the server; Login opens the session with the password (SSH.NET
' does both at once). SSH.NET reports no protocol traffic: CommandSent names each operation as it starts.
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Namespace Net

    Public Enum SftpState
        Disconnected
        Connected
        Ready
        Disposed
    End Enum

    Public Class SftpSettings
        Public Property UseLargeBuffers As Boolean
        Public Property DisablePathNormalization As Boolean
    End Class

    Public Class SftpItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsDirectory As Boolean
        Public ReadOnly Property IsFile As Boolean
        Public ReadOnly Property Modified As Date
        Public ReadOnly Property LastAccessTime As Date?
        Public ReadOnly Property Length As Long

        Friend Sub New(ByVal File As ISftpFile)
            Name = File.Name
            IsDirectory = File.IsDirectory
            IsFile = File.IsRegularFile
            Modified = File.LastWriteTime
            LastAccessTime = File.LastAccessTime
            Length = File.Length
        End Sub
    End Class

    Public Class SftpItemCollection
        Inherits List(Of SftpItem)
    End Class

    Public Class SftpCommandSentEventArgs
        Inherits EventArgs
        Public Property Command As String
    End Class

    Public Class SftpResponseReadEventArgs
        Inherits EventArgs
        Public Property Response As String
    End Class

    Public Class SftpStateChangedEventArgs
        Inherits EventArgs
        Public Property OldState As SftpState
        Public Property NewState As SftpState
    End Class

    Public Class SftpTransferProgressChangedEventArgs
        Inherits EventArgs
        Public Property BytesTransferred As Long
        Public Property BytesTotal As Long
        Public Property BytesSinceLastEvent As Integer
    End Class

    Public Class Sftp
        Implements IDisposable

        Private m_Client As SftpClient
        Private m_Host As String
        Private m_Port As Integer
        Private m_State As SftpState = SftpState.Disconnected

        Public ReadOnly Property Settings As New SftpSettings
        Public Property LogWriter As FileLogWriter
        Public Property Proxy As Proxy

        Public Event TransferProgressChanged As EventHandler(Of SftpTransferProgressChangedEventArgs)
        Public Event CommandSent As EventHandler(Of SftpCommandSentEventArgs)
        Public Event ResponseRead As EventHandler(Of SftpResponseReadEventArgs)
        Public Event StateChanged As EventHandler(Of SftpStateChangedEventArgs)

        Public Property State As SftpState
            Get
                Return m_State
            End Get
            Private Set(ByVal value As SftpState)
                Dim Old As SftpState = m_State
                m_State = value
                If Old <> value Then RaiseEvent StateChanged(Me, New SftpStateChangedEventArgs With {.OldState = Old, .NewState = value})
            End Set
        End Property

        Public Sub Connect(ByVal ServerName As String, ByVal ServerPort As Integer)
            m_Host = ServerName
            m_Port = ServerPort
            State = SftpState.Connected
        End Sub

        Public Sub Login(ByVal UserName As String, ByVal Password As String)
            Sent("login " & UserName & "@" & m_Host)
            Dim Password2 As New PasswordAuthenticationMethod(UserName, Password)
            Dim Info As ConnectionInfo
            If Proxy Is Nothing OrElse Proxy.ProxyType = ProxyType.None Then
                Info = New ConnectionInfo(m_Host, m_Port, UserName, Password2)
            Else
                Dim Kind As ProxyTypes = If(Proxy.ProxyType = ProxyType.Socks4, ProxyTypes.Socks4, If(Proxy.ProxyType = ProxyType.Socks5, ProxyTypes.Socks5, ProxyTypes.Http))
                Info = New ConnectionInfo(m_Host, m_Port, UserName, Kind, Proxy.Host, Proxy.Port, Proxy.UserName, Proxy.Password, Password2)
            End If
            If m_Client IsNot Nothing Then m_Client.Dispose()
            m_Client = New SftpClient(Info)
            m_Client.Connect()
            State = SftpState.Ready
        End Sub

        Private Sub Sent(ByVal Command As String)
            LogWriter?.Write(Command)
            RaiseEvent CommandSent(Me, New SftpCommandSentEventArgs With {.Command = Command})
        End Sub

        Private Function Client(ByVal Command As String) As SftpClient
            If m_Client Is Nothing Then Throw New InvalidOperationException("Not logged in.")
            Sent(Command)
            Return m_Client
        End Function

        Public Function GetCurrentDirectory() As String
            Return Client("pwd").WorkingDirectory
        End Function

        Public Sub ChangeDirectory(ByVal Path As String)
            Client("cd " & Path).ChangeDirectory(Path)
        End Sub

        Public Function FileExists(ByVal Path As String) As Boolean
            Return Client("stat " & Path).Exists(Path) AndAlso m_Client.GetAttributes(Path).IsRegularFile
        End Function

        Public Function DirectoryExists(ByVal Path As String) As Boolean
            Return Client("stat " & Path).Exists(Path) AndAlso m_Client.GetAttributes(Path).IsDirectory
        End Function

        Public Function GetFileLength(ByVal Path As String) As Long
            Return Client("stat " & Path).GetAttributes(Path).Size
        End Function

        Public Function GetFileDateTime(ByVal Path As String) As Date
            Return Client("stat " & Path).GetAttributes(Path).LastWriteTime
        End Function

        Public Sub SetFileDateTime(ByVal Path As String, ByVal Value As Date)
            Dim Attributes As SftpFileAttributes = Client("setstat " & Path).GetAttributes(Path)
            Attributes.LastWriteTimeUtc = Value.ToUniversalTime()
            m_Client.SetAttributes(Path, Attributes)
        End Sub

        ''' <summary>Makes the one folder named and returns its path.</summary>
        Public Function CreateDirectory(ByVal Path As String) As String
            Client("mkdir " & Path).CreateDirectory(Path)
            Return Path
        End Function

        Public Sub RemoveDirectory(ByVal Path As String)
            Client("rmdir " & Path).DeleteDirectory(Path)
        End Sub

        Public Sub DeleteFile(ByVal Path As String)
            Client("rm " & Path).DeleteFile(Path)
        End Sub

        Public Sub Rename(ByVal FromPath As String, ByVal ToPath As String)
            Client("rename " & FromPath & " " & ToPath).RenameFile(FromPath, ToPath)
        End Sub

        ''' <summary>A stream that writes the file where its Position is set; on closing, the file ends where the writing stopped.</summary>
        Public Function GetUploadStream(ByVal Path As String) As IO.Stream
            Return New TransferStream(Client("put " & Path).Open(Path, IO.FileMode.OpenOrCreate, IO.FileAccess.Write), 0, AddressOf Progress, Nothing)
        End Function

        Public Function GetDownloadStream(ByVal Path As String) As IO.Stream
            Return New TransferStream(Client("get " & Path).OpenRead(Path), 0, AddressOf Progress, Nothing)
        End Function

        Private Sub Progress(ByVal Transferred As Long, ByVal SinceLast As Integer)
            RaiseEvent TransferProgressChanged(Me, New SftpTransferProgressChangedEventArgs With {.BytesTransferred = Transferred, .BytesSinceLastEvent = SinceLast})
        End Sub

        ''' <summary>The items of the current folder, or those whose names fit Mask (* and ?).</summary>
        Public Function GetList(Optional ByVal Mask As String = "") As SftpItemCollection
            Dim List As New SftpItemCollection
            For Each File As ISftpFile In Client("ls " & Mask).ListDirectory(m_Client.WorkingDirectory)
                If File.Name <> "." AndAlso File.Name <> ".." AndAlso (Mask = "" OrElse File.Name Like Mask) Then List.Add(New SftpItem(File))
            Next
            Return List
        End Function

        Public Sub Disconnect()
            If m_Client IsNot Nothing AndAlso m_Client.IsConnected Then m_Client.Disconnect()
            State = SftpState.Disconnected
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Client IsNot Nothing Then m_Client.Dispose()
            m_Client = Nothing
            State = SftpState.Disposed
        End Sub
    End Class

End Namespace
