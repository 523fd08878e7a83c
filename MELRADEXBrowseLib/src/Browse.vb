Imports System.IO
Imports System.Security.Principal

''' <summary>
''' A file browse for the file I/O service: the folders and files of a folder (or the drives, with no path), as
''' the account of the caller sees them, answered in one pass through the return delegate as FileCompleted.
''' </summary>
Public Class Browse
    Public Delegate Sub ReturnDelegate(ByVal BrowseRequest As BrowseRequest)

    Private ReadOnly m_Common As MELRADEXCommon
    Private ReadOnly m_ReturnDelegate As ReturnDelegate
    Private m_RequestorId As WindowsIdentity

    ''' <summary>Identifies the browse between requests.</summary>
    Public ReadOnly Property BrowseId As Guid = Guid.NewGuid

    Public Sub New(ByVal Common As MELRADEXCommon, ByVal ReturnDelegate As ReturnDelegate)
        m_Common = Common
        m_ReturnDelegate = ReturnDelegate
    End Sub

    ''' <summary>The caller the browse runs as; Nothing runs it as the service.</summary>
    Public Sub SavePrivilegedCallMembers(ByVal RequestorId As WindowsIdentity)
        m_RequestorId = RequestorId
    End Sub

    ''' <summary>Lists Path: its folders, then its files, each a MELRADEXFindDataMember; the drives when Path is empty.</summary>
    Public Sub Browse(ByVal Path As String, ByVal BrowseClassId As Guid)
        Dim Reply As New BrowseRequest With {.RequestType = BrowseRequest.RequestTypes.FileCompleted, .BrowseClassId = BrowseClassId, .Path = Path,
                                             .Flags = BrowseRequest.BrowseFlags.LastRange}
        Dim Context As WindowsImpersonationContext = Nothing
        Try
            If m_RequestorId IsNot Nothing AndAlso Not m_RequestorId.IsAnonymous Then Context = m_RequestorId.Impersonate()
            Dim Entries As New List(Of Object)
            If String.IsNullOrEmpty(Path) Then
                For Each Drive As DriveInfo In DriveInfo.GetDrives()
                    Entries.Add(New MELRADEXFindDataMember With {.FileName = Drive.Name, .dwFileAttributes = MELRADEXEnumLib.WinAPIs.FileAttributes.Directory})
                Next
            Else
                Dim Folder As New DirectoryInfo(Path)
                For Each Item As FileSystemInfo In Folder.GetDirectories().Cast(Of FileSystemInfo).Concat(Folder.GetFiles())
                    Entries.Add(New MELRADEXFindDataMember With {
                        .FileName = Item.Name, .dwFileAttributes = CType(Item.Attributes, MELRADEXEnumLib.WinAPIs.FileAttributes),
                        .ftCreationTime = Item.CreationTimeUtc.ToFileTimeUtc, .ftLastAccessTime = Item.LastAccessTimeUtc.ToFileTimeUtc,
                        .ftLastWriteTime = Item.LastWriteTimeUtc.ToFileTimeUtc, .FileSize = If(TypeOf Item Is FileInfo, DirectCast(Item, FileInfo).Length, 0)})
                Next
            End If
            Reply.EnumeratedObjects = Entries.ToArray()
        Catch ex As Exception
            Reply.ExceptionData = New MELRADEXExceptionData(ex)
        Finally
            If Context IsNot Nothing Then Context.Undo()
        End Try
        If m_ReturnDelegate IsNot Nothing Then m_ReturnDelegate(Reply)
    End Sub

    ''' <summary>Lists Path on the computer ComputerName, through its share (\\ComputerName\Path).</summary>
    Public Sub Browse(ByVal ComputerName As String, ByVal BrowseShared As Boolean, ByVal DomainName As String, ByVal UserName As String, ByVal Password As String,
                      ByVal DecryptionKeyId As Integer, ByVal Path As String, ByVal BrowseClassId As Guid)
        Browse("\\" & ComputerName & "\" & If(Path, "").TrimStart("\"c), BrowseClassId)
    End Sub
End Class
