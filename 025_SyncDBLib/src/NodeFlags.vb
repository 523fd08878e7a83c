Namespace Enums
    ''' <summary>Flags of a Nodes row as the sync engine and the scheduler test them.</summary>
    <Flags()>
    Public Enum NodeFlags As Integer
        ''' <summary>The scan requested covers the subfolders too.</summary>
        ScanSubfolders = 2
        ''' <summary>The folder was taken out of processing after its alerts went unresolved.</summary>
        Deactivated = &H1000000
    End Enum
End Namespace
