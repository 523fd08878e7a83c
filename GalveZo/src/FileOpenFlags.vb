''' <summary>Bits of a path's open flags (SuperOpenParams.Flags) that the copy reads besides MELRADEXFileRequest2's own.</summary>
<Flags>
Public Enum FileOpenFlags As Long
    ''' <summary>The path was opened through a DFS link.</summary>
    DFS = &H4000000000000000L
End Enum
