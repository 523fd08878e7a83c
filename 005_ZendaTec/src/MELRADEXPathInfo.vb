''' <summary>
''' The parts of a Windows path: "E:\Old\Sales.mdf" has DriveOrShare "E:", Directory "\Old\" and FileNameAndExt
''' "Sales.mdf"; "\\srv\share\a\b.bak" has DriveOrShare "\\srv\share". Forward slashes separate as backslashes do.
''' </summary>
Public Class MELRADEXPathInfo
    Private ReadOnly m_Path As String
    Private ReadOnly m_Root As String
    Private ReadOnly m_Directory As String
    Private ReadOnly m_FileName As String

    ''' <param name="Options">Further settings some callers pass; the members here read only the path.</param>
    Public Sub New(Path As String, ParamArray Options() As Object)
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

    Public ReadOnly Property FileNameAndExt As String
        Get
            Return m_FileName
        End Get
    End Property
End Class
