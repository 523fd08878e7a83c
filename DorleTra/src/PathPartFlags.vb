Partial Public Class MELRADEXCommon
    ''' <summary>Options of <see cref="MELRADEX_SplitPath"/>.</summary>
    <Flags>
    Public Enum PathPartFlags
        None = 0
        ''' <summary>Also find whether the path's folder exists (<see cref="MELRADEXPathParts.DirectoryExists"/>).</summary>
        CheckOnly = &H1
    End Enum
End Class
