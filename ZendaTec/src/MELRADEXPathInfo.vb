''' <summary>
''' The parts of a Windows path: "E:\Old\Sales.mdf" has DriveOrShare "E:", Directory "\Old\" and FileNameAndExt
''' "Sales.mdf"; "\\srv\share\a\b.bak" has DriveOrShare "\\srv\share". Forward slashes separate as backslashes do.
''' </summary>
Public Class MELRADEXPathInfo
    Private m_Path As String
    Private m_Root As String
    Private m_Directory As String
    Private m_FileName As String
    Private ReadOnly m_RootPathLength As Integer

    ''' <param name="Options">Further settings some callers pass; the third, when a number, is the length of the
    ''' job's root folder at the start of the path (RootPath).</param>
    Public Sub New(Path As String, ParamArray Options() As Object)
        If Options IsNot Nothing AndAlso Options.Length >= 3 AndAlso TypeOf Options(2) Is Integer Then m_RootPathLength = CInt(Options(2))
        FullPath = Path
    End Sub

    ''' <summary>The whole path; setting it parses the new path.</summary>
    Public Property FullPath As String
        Get
            Return m_Path
        End Get
        Set(value As String)
            Parse(value)
        End Set
    End Property

    Private Sub Parse(Path As String)
        m_Path = If(Path, "")
        Dim Rest As String = m_Path
        If Rest.StartsWith("\\") Then
            ' A share is "\\server\share"; what follows is its folder and file.
            Dim ServerEnd As Integer = Rest.IndexOf("\"c, 2)
            Dim ShareEnd As Integer = If(ServerEnd < 0, -1, Rest.IndexOf("\"c, ServerEnd + 1))
            If ShareEnd < 0 Then ShareEnd = Rest.Length
            m_Root = Rest.Substring(0, ShareEnd)
        ElseIf Rest.Length >= 2 AndAlso Rest(1) = ":"c Then
            m_Root = Rest.Substring(0, 2)
        Else
            m_Root = ""
        End If
        Rest = Rest.Substring(m_Root.Length)
        Dim LastSep As Integer = Rest.LastIndexOfAny({"\"c, "/"c})
        m_Directory = Rest.Substring(0, LastSep + 1)
        m_FileName = Rest.Substring(LastSep + 1)
    End Sub

    ''' <summary>The path as Windows functions take it; Prefixed puts the long-path prefix "\\?\" (or "\\?\UNC\" for a share) before it.</summary>
    Public Function InternalPath(Optional Prefixed As Boolean = False) As String
        Return DriveOrShare(Prefixed) & m_Directory & m_FileName
    End Function

    ''' <summary>The drive ("E:") or share ("\\srv\share"), with the long-path prefix when Prefixed.</summary>
    Public Function DriveOrShare(Optional Prefixed As Boolean = False) As String
        If Not Prefixed OrElse m_Root = "" Then Return m_Root
        If m_Root.StartsWith("\\") Then Return "\\?\UNC\" & m_Root.Substring(2)
        Return "\\?\" & m_Root
    End Function

    ''' <summary>The folders between the drive or share and the file name, from the first separator to the last.</summary>
    Public ReadOnly Property Directory As String
        Get
            Return m_Directory
        End Get
    End Property

    ''' <summary>The file name with its extension (FileNameAndExt).</summary>
    Public ReadOnly Property FileName As String
        Get
            Return m_FileName
        End Get
    End Property

    Public ReadOnly Property FileNameAndExt As String
        Get
            Return m_FileName
        End Get
    End Property

    Public ReadOnly Property IsUNC As Boolean
        Get
            Return m_Path.StartsWith("\\")
        End Get
    End Property

    Public ReadOnly Property IsURL As Boolean
        Get
            Return m_Path.Contains("://")
        End Get
    End Property

    ''' <summary>A path of a domain's DFS namespace (\\domain\root): a share path whose server is this computer's domain.</summary>
    Public ReadOnly Property IsDFS As Boolean
        Get
            If Not IsUNC Then Return False
            Dim Domain As String = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
            Return Domain <> "" AndAlso {Domain, Domain.Split("."c)(0)}.Contains(ServerName(), StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>The job's root folder the path starts with (its length was given), else its drive or share.</summary>
    Public ReadOnly Property RootPath As String
        Get
            If m_RootPathLength > 0 AndAlso m_RootPathLength <= m_Path.Length Then Return m_Path.Substring(0, m_RootPathLength).TrimEnd("\"c, "/"c)
            Return m_Root
        End Get
    End Property

    ''' <summary>The computer the path is on: the server of a share, else this computer.</summary>
    Public Function ServerName(Optional Prefixed As Boolean = False) As String
        If Not IsUNC Then Return Environment.MachineName
        Dim Server As String = m_Root.Substring(2).Split("\"c)(0)
        Return If(Prefixed, "\\" & Server, Server)
    End Function

    ''' <summary>The path as seen on its own computer: an administrative share "\\srv\E$\a" is "E:\a".</summary>
    Public ReadOnly Property LocalPath As String
        Get
            If IsUNC AndAlso m_Root.EndsWith("$") AndAlso m_Root.Length >= 3 AndAlso m_Root(m_Root.Length - 3) = "\"c Then
                Return m_Root(m_Root.Length - 2) & ":" & m_Directory & m_FileName
            End If
            Return m_Path
        End Get
    End Property

    ''' <summary>How many parts the path has between its separators: "C:\a\b" has 3 ("C:", "a", "b"), "\\srv\share\a" has 3
    ''' ("srv", "share", "a"), "/tmp/a" has 3 (an empty drive, "tmp", "a").</summary>
    Public ReadOnly Property Segments As Integer
        Get
            Return SegmentList.Length
        End Get
    End Property

    ''' <summary>Part Index of the path, counted from 1.</summary>
    Public Function Segment(Index As Integer) As String
        Return SegmentList(Index - 1)
    End Function

    Private Function SegmentList() As String()
        Dim Path As String = If(IsUNC, m_Path.Substring(2), m_Path).TrimEnd("\"c, "/"c)
        Return Path.Split("\"c, "/"c)
    End Function
End Class
