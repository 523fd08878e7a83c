''' <summary>The network shares of one computer, read from it when the set is made (NetShareEnum).</summary>
Friend Class ShareSet
    ''' <summary>A share as NetShareEnum and NetShareGetInfo give it at level 2.</summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Friend Structure SHARE_INFO_2
        Public Netname As String
        Public ShareType As Integer
        Public Remark As String
        Public Permissions As Integer
        Public MaxUses As Integer
        Public CurrentUses As Integer
        Public Path As String
        Public Password As String
        Public Overrides Function ToString() As String
            Return String.Format("Netname={0}, Type={1}, Path={2}, Remark={3}", Netname, ShareType, Path, Remark)
        End Function
    End Structure

    Private Const STYPE_DISKTREE As Integer = 0
    Private ReadOnly m_Shares As New Dictionary(Of String, ShareItem)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Reads the disk shares of ServerName.</summary>
    Public Sub New(ServerName As String)
        Dim Buffer As IntPtr = IntPtr.Zero, EntriesRead, TotalEntries, ResumeHandle As Integer
        Dim Result As Integer = MELRADEXEnumLib.WinAPIs.NetShareEnum("\\" & ServerName, 2, Buffer, -1, EntriesRead, TotalEntries, ResumeHandle)
        Try
            If Result <> 0 Then Throw New ComponentModel.Win32Exception(Result)
            Dim Size As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(SHARE_INFO_2))
            For Index = 0 To EntriesRead - 1
                Dim Info = CType(Runtime.InteropServices.Marshal.PtrToStructure(Buffer + Index * Size, GetType(SHARE_INFO_2)), SHARE_INFO_2)
                If (Info.ShareType And &HFFFF) = STYPE_DISKTREE Then
                    m_Shares(Info.Netname) = New ShareItem With {.Netname = Info.Netname, .Path = Info.Path, .MProCreated = If(Info.Remark, "").EndsWith("**MPRO**")}
                End If
            Next
        Finally
            If Buffer <> IntPtr.Zero Then MELRADEXEnumLib.WinAPIs.NetApiBufferFree(Buffer)
        End Try
    End Sub

    ''' <summary>The share ShareName; Nothing when the computer has none of that name.</summary>
    Default Public ReadOnly Property Item(ShareName As String) As ShareItem
        Get
            Dim Share As ShareItem = Nothing
            m_Shares.TryGetValue(ShareName, Share)
            Return Share
        End Get
    End Property

    ''' <summary>The shares of Path or of a folder below it.</summary>
    Public Function GetSharesByPath(Path As String) As List(Of ShareItem)
        Dim Folder As String = Path.TrimEnd("\"c) & "\"
        Return m_Shares.Values.Where(Function(s) (s.Path.TrimEnd("\"c) & "\").StartsWith(Folder, StringComparison.OrdinalIgnoreCase)).ToList
    End Function

    ''' <summary>True when Path is itself the folder of a share.</summary>
    Public Function IsPathAShare(Path As String) As Boolean
        Return m_Shares.Values.Any(Function(s) String.Equals(s.Path.TrimEnd("\"c), Path.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase))
    End Function
End Class
