Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>Bits of a task path's flags as the delete code reads them.</summary>
    <Flags>
    Public Enum FileActionFlags As Integer
        ''' <summary>A folder is removed with its contents.</summary>
        ACT_FILTER_RECURSIVE = WinAPIs.dwPathActionFlags.Recursive
    End Enum
End Class
