Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>The kind of network resource a path names (WNet's RESOURCETYPE values).</summary>
    Public Enum WNetResourceType As Integer
        RESOURCETYPE_ANY = 0
        RESOURCETYPE_DISK = 1
    End Enum
End Class
