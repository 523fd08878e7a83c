''' <summary>The attributes to set on a file or folder, and whether to set its NTFS compression with them; ErrorCode returns the Windows error.</summary>
Public Class MELRADEXAttributes
    <Flags>
    Public Enum MELRADEX_Attrib_Flags As Integer
        None = 0
        ''' <summary>Set the compression the Compressed attribute names, through a handle.</summary>
        SetCompress = 1
    End Enum

    Public Property Flags As MELRADEX_Attrib_Flags
    Public Property FilePath As MELRADEXPathInfo
    Public Property Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes
    Public Property ErrorCode As Integer
End Class
