' Stand-in for Rebex's FTP client, which can't be had here: the members the file I/O service calls, handed
' on to the served FluentFTP. Connect notes the server; Login opens the connection and logs in (FluentFTP
' does both at once). FluentFTP has no MODE Z, so TransferMode is kept and the data goes uncompressed.
' Listings are parsed by FluentFTP's parser; a line it can't read is offered to FtpItem.ItemParse.
Imports FluentFTP
Imports FluentFTP.Exceptions

Namespace Net

    Public Enum FtpState
        Disconnected
        Ready
        Disposed
    End Enum

    Public Enum FtpTransferMode
        Stream
        Zlib
    End Enum

    Public Enum FtpItemType
        File
        Directory
    End Enum

    Public Class FtpSettings
        Public Property UseLargeBuffers As Boolean
    End Class

    Public Class FtpResponse
        Public ReadOnly Property Code As Integer
        Public ReadOnly Property Description As String

        Public Sub New(ByVal Code As Integer, ByVal Description As String)
            Me.Code = Code
            Me.Description = Description
        End Sub
    End Class

    Public Class FtpException
        Inherits Exception

        Public ReadOnly Property Response As FtpResponse

        Public Sub New(ByVal Message As String, ByVal Response As FtpResponse, ByVal Inner As Exception)
            MyBase.New(Message, Inner)
            Me.Response = Response
        End Sub
    End Class

    Public Class FtpItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property Length As Long
        Public ReadOnly Property Modified As Date
        Public ReadOnly Property SymlinkPath As String
        Private ReadOnly m_Type As FtpItemType

        ''' <summary>Raised for each line of a listing, with the item FluentFTP read from it (Nothing when it read none); a handler may set Item.</summary>
        Public Shared Event ItemParse As EventHandler(Of FtpItemParseEventArgs)

        Public Sub New(ByVal Name As String, ByVal Length As Long, ByVal Type As FtpItemType, ByVal Modified As Date, ByVal SymlinkPath As String)
            Me.Name = Name
            Me.Length = Length
            m_Type = Type
            Me.Modified = Modified
            Me.SymlinkPath = SymlinkPath
        End Sub

        Public ReadOnly Property IsDirectory As Boolean
            Get
                Return m_Type = FtpItemType.Directory
            End Get
        End Property

        Public ReadOnly Property IsFile As Boolean
            Get
                Return m_Type = FtpItemType.File
            End Get
        End Property

        Friend Shared Function Parse(ByVal Sender As Object, ByVal RawLine As String, ByVal Parsed As FtpListItem) As FtpItem
            Dim e As New FtpItemParseEventArgs(RawLine)
            ' A symbolic link gets no item here, so it is left out of GetList unless an ItemParse
            ' handler supplies one, and SymlinkPath is always Nothing. Rebex lists links as items
            ' of their own, with SymlinkPath set.
            If Parsed IsNot Nothing AndAlso Parsed.Type <> FtpObjectType.Link Then
                e.Item = New FtpItem(Parsed.Name, Parsed.Size, If(Parsed.Type = FtpObjectType.Directory, FtpItemType.Directory, FtpItemType.File), Parsed.Modified, Nothing)
            End If
            RaiseEvent ItemParse(Sender, e)
            Return e.Item
        End Function
    End Class

    Public Class FtpItemParseEventArgs
        Inherits EventArgs

        Public Property Item As FtpItem
        Public ReadOnly Property RawLine As String

        Public Sub New(ByVal RawLine As String)
            Me.RawLine = RawLine
        End Sub
    End Class

    Public Class FtpList
        Inherits List(Of FtpItem)
    End Class

    Public Class FtpCommandSentEventArgs
        Inherits EventArgs
        Public Property Command As String
    End Class

    Public Class FtpResponseReadEventArgs
        Inherits EventArgs
        Public Property Response As String
    End Class

    Public Class FtpStateChangedEventArgs
        Inherits EventArgs
        Public Property OldState As FtpState
        Public Property NewState As FtpState
    End Class

    Public Class FtpTransferProgressChangedEventArgs
        Inherits EventArgs
        Public Property BytesTransferred As Long
        Public Property BytesTotal As Long
        Public Property BytesSinceLastEvent As Integer
    End Class

    Public Class Ftp
        Implements IDisposable

        Private m_Client As FtpClient
        Private m_Host As String
        Private m_Port As Integer
        Private m_Mode As SslMode
        Private m_State As FtpState = FtpState.Disconnected

        Public Property TransferMode As FtpTransferMode
        Public Property UploadBufferLength As Integer
        Public ReadOnly Property Settings As New FtpSettings
        ''' <summary>Seconds a reply or data may take; 0 leaves FluentFTP's.</summary>
        Public Property Timeout As Integer
        ''' <summary>Kilobytes a second (bytes a millisecond); 0 for no limit.</summary>
        Public Property MaxDownloadSpeed As Integer
        Public Property MaxUploadSpeed As Integer
        Public Property LogWriter As FileLogWriter
        Public Property Proxy As FtpProxy
        Public Property Passive As Boolean
        Public Property TlsDebugLevel As TlsDebugLevel

        Public Event TransferProgressChanged As EventHandler(Of FtpTransferProgressChangedEventArgs)
        Public Event CommandSent As EventHandler(Of FtpCommandSentEventArgs)
        Public Event ResponseRead As EventHandler(Of FtpResponseReadEventArgs)
        Public Event StateChanged As EventHandler(Of FtpStateChangedEventArgs)

        Public Property State As FtpState
            Get
                Return m_State
            End Get
            Private Set(ByVal value As FtpState)
                Dim Old As FtpState = m_State
                m_State = value
                If Old <> value Then RaiseEvent StateChanged(Me, New FtpStateChangedEventArgs With {.OldState = Old, .NewState = value})
            End Set
        End Property

        Public ReadOnly Property EnabledExtensions As String
            Get
                If m_Client Is Nothing Then Return ""
                Return String.Join(", ", m_Client.Capabilities)
            End Get
        End Property

        Public Sub Connect(ByVal ServerName As String, ByVal ServerPort As Integer, ByVal Mode As SslMode)
            m_Host = ServerName
            m_Port = ServerPort
            m_Mode = Mode
        End Sub

        ' The TLS parameters are the ones FluentFTP negotiates itself.
        Public Sub Connect(ByVal ServerName As String, ByVal ServerPort As Integer, ByVal Parameters As TlsParameters, ByVal Mode As SslMode)
            Connect(ServerName, ServerPort, Mode)
        End Sub

        Public Sub Login(ByVal UserName As String, ByVal Password As String)
            If m_Client IsNot Nothing Then m_Client.Dispose()
            If Proxy Is Nothing OrElse Proxy.ProxyType = FtpProxyType.None Then
                m_Client = New FtpClient()
            Else
                Dim Profile As New FtpProxyProfile With {.ProxyHost = Proxy.Host, .ProxyPort = Proxy.Port}
                If Not String.IsNullOrEmpty(Proxy.UserName) Then Profile.ProxyCredentials = New Global.System.Net.NetworkCredential(Proxy.UserName, Proxy.Password)
                Select Case Proxy.ProxyType
                    Case FtpProxyType.Socks4 : m_Client = New Global.FluentFTP.Proxy.SyncProxy.FtpClientSocks4Proxy(Profile)
                    Case FtpProxyType.Socks5 : m_Client = New Global.FluentFTP.Proxy.SyncProxy.FtpClientSocks5Proxy(Profile)
                    Case Else : m_Client = New Global.FluentFTP.Proxy.SyncProxy.FtpClientHttp11Proxy(Profile)
                End Select
            End If
            m_Client.Host = m_Host
            m_Client.Port = m_Port
            m_Client.Credentials = New Global.System.Net.NetworkCredential(UserName, Password)
            With m_Client.Config
                .EncryptionMode = If(m_Mode = SslMode.Implicit, FtpEncryptionMode.Implicit, If(m_Mode = SslMode.Explicit, FtpEncryptionMode.Explicit, FtpEncryptionMode.None))
                .DataConnectionType = If(Passive, FtpDataConnectionType.PASV, FtpDataConnectionType.PORT)
                ' Timeout is read as seconds and multiplied by 1000 for FluentFTP. Rebex's own
                ' Timeout is in milliseconds, so a value set for Rebex would wait a thousand times
                ' longer here.
                If Timeout > 0 Then
                    .ReadTimeout = Timeout * 1000
                    .DataConnectionReadTimeout = Timeout * 1000
                End If
            End With
            m_Client.LegacyLogger = AddressOf Logged
            Run(Sub() m_Client.Connect())
            State = FtpState.Ready
        End Sub

        ' FluentFTP logs each command and reply it exchanges: they become CommandSent and ResponseRead.
        Private Sub Logged(ByVal Level As FtpTraceLevel, ByVal Message As String)
            LogWriter?.Write(Message)
            If Message.StartsWith("Command:") Then
                RaiseEvent CommandSent(Me, New FtpCommandSentEventArgs With {.Command = Message.Substring(8).Trim()})
            ElseIf Message.StartsWith("Response:") Then
                RaiseEvent ResponseRead(Me, New FtpResponseReadEventArgs With {.Response = Message.Substring(9).Trim()})
            End If
        End Sub

        ' Runs a FluentFTP call; a server's refusal comes back as FtpException with the reply's code.
        Private Function Run(Of T)(ByVal Action As Func(Of T)) As T
            If m_Client Is Nothing Then Throw New FtpException("Not connected.", New FtpResponse(0, ""), Nothing)
            Try
                Return Action()
            Catch ex As FtpCommandException
                Throw New FtpException(ex.Message, New FtpResponse(CInt(Val(ex.CompletionCode)), ex.Message), ex)
            Catch ex As FluentFTP.Exceptions.FtpException
                Throw New FtpException(ex.Message, New FtpResponse(0, ex.Message), ex)
            Catch ex As TimeoutException
                Throw New FtpException("Timeout exceeded.", New FtpResponse(0, ex.Message), ex)
            Catch ex As IO.IOException When Not m_Client.IsConnected
                State = FtpState.Disconnected
                Throw New FtpException(ex.Message, New FtpResponse(0, ex.Message), ex)
            End Try
        End Function

        Private Sub Run(ByVal Action As Action)
            Run(Function()
                    Action()
                    Return True
                End Function)
        End Sub

        ' A command whose reply must be a success, else FtpException.
        Private Sub Command(ByVal Text As String)
            Refused(Run(Function() m_Client.Execute(Text)))
        End Sub

        Private Shared Sub Refused(ByVal Reply As FtpReply)
            If Not Reply.Success Then Throw New FtpException(Reply.Message, New FtpResponse(CInt(Val(Reply.Code)), Reply.Message), Nothing)
        End Sub

        Public Function GetCurrentDirectory() As String
            Return Run(Function() m_Client.GetWorkingDirectory())
        End Function

        Public Sub ChangeDirectory(ByVal Path As String)
            Run(Sub() m_Client.SetWorkingDirectory(Path))
        End Sub

        Public Function DirectoryExists(ByVal Path As String) As Boolean
            Return Run(Function() m_Client.DirectoryExists(Path))
        End Function

        Public Function FileExists(ByVal Path As String) As Boolean
            Return Run(Function() m_Client.FileExists(Path))
        End Function

        ''' <summary>Makes the one folder named (MKD) and returns its path.</summary>
        Public Function CreateDirectory(ByVal Path As String) As String
            Command("MKD " & Path)
            Return Path
        End Function

        ''' <summary>Removes the folder named (RMD), which must be empty.</summary>
        Public Sub RemoveDirectory(ByVal Path As String)
            Command("RMD " & Path)
        End Sub

        Public Sub DeleteFile(ByVal Path As String)
            Command("DELE " & Path)
        End Sub

        Public Sub Rename(ByVal FromPath As String, ByVal ToPath As String)
            Run(Sub() m_Client.Rename(FromPath, ToPath))
        End Sub

        Public Function GetFileLength(ByVal Path As String) As Long
            Dim Size As Long = Run(Function() m_Client.GetFileSize(Path, -1))
            ' FluentFTP gives -1 for any failed SIZE, so the 550 here is fixed and is not the code
            ' the server sent. Rebex's exception carries the reply the server actually gave.
            If Size < 0 Then Throw New FtpException("No size for " & Path, New FtpResponse(550, ""), Nothing)
            Return Size
        End Function

        Public Function GetFileDateTime(ByVal Path As String) As Date
            Return Run(Function() m_Client.GetModifiedTime(Path))
        End Function

        Public Sub SetFileDateTime(ByVal Path As String, ByVal Value As Date)
            Run(Sub() m_Client.SetModifiedTime(Path, Value))
        End Sub

        Public Sub PutFile(ByVal Source As IO.Stream, ByVal Path As String)
            Using Target As IO.Stream = GetUploadStream(Path, IO.SeekOrigin.Begin, 0)
                Source.CopyTo(Target)
            End Using
        End Sub

        ''' <summary>A stream that writes the file from Offset on (STOR, or APPE past the start).</summary>
        Public Function GetUploadStream(ByVal Path As String, ByVal Origin As IO.SeekOrigin, ByVal Offset As Long) As IO.Stream
            ' Origin is ignored, and any Offset above 0 appends to the end of the remote file
            ' whatever its value. The data therefore lands at Offset only when the remote file is
            ' exactly that long, while Rebex places it where Origin and Offset say.
            Dim Inner As IO.Stream = Run(Function() If(Offset > 0, m_Client.OpenAppend(Path, FtpDataType.Binary, False), m_Client.OpenWrite(Path, FtpDataType.Binary, False)))
            Return New TransferStream(Inner, MaxUploadSpeed, AddressOf Progress, AddressOf TransferDone)
        End Function

        ''' <summary>A stream that reads the file from Offset on (REST and RETR).</summary>
        Public Function GetDownloadStream(ByVal Path As String, ByVal Origin As IO.SeekOrigin, ByVal Offset As Long) As IO.Stream
            ' Origin is ignored here as well: Offset always counts from the start of the file,
            ' whatever origin the caller passes.
            Dim Inner As IO.Stream = Run(Function() m_Client.OpenRead(Path, FtpDataType.Binary, Offset, False))
            Return New TransferStream(Inner, MaxDownloadSpeed, AddressOf Progress, AddressOf TransferDone)
        End Function

        Private Sub Progress(ByVal Transferred As Long, ByVal SinceLast As Integer)
            RaiseEvent TransferProgressChanged(Me, New FtpTransferProgressChangedEventArgs With {.BytesTransferred = Transferred, .BytesSinceLastEvent = SinceLast})
        End Sub

        ' The server's reply to the end of a transfer; a refusal is an FtpException.
        Private Sub TransferDone()
            Refused(Run(Function() m_Client.GetReply()))
        End Sub

        ''' <summary>The items of the current folder (LIST).</summary>
        Public Function GetList() As FtpList
            Dim Lines As List(Of String) = Run(Function() m_Client.ExecuteDownloadText("LIST"))
            Dim Parser As New Helpers.FtpListParser(m_Client)
            Parser.Init(m_Client.ServerOS, FtpParser.Auto)
            Dim Folder As String = GetCurrentDirectory()
            Dim List As New FtpList
            For Each Line As String In Lines
                Dim Parsed As FtpListItem = Nothing
                Try
                    Parsed = Parser.ParseSingleLine(Folder, Line, m_Client.Capabilities, False)
                Catch ex As Exception
                End Try
                Dim Item As FtpItem = FtpItem.Parse(Me, Line, Parsed)
                If Item IsNot Nothing AndAlso Item.Name <> "." AndAlso Item.Name <> ".." Then List.Add(Item)
            Next
            Return List
        End Function

        Public Sub Disconnect()
            If m_Client IsNot Nothing AndAlso m_Client.IsConnected Then Run(Sub() m_Client.Disconnect())
            State = FtpState.Disconnected
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Client IsNot Nothing Then m_Client.Dispose()
            m_Client = Nothing
            State = FtpState.Disposed
        End Sub
    End Class

End Namespace
