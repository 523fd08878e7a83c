Namespace Enums
    ''' <summary>Flags of a Nodes row as the sync engine tests them.</summary>
    <Flags()>
    Public Enum NodeFlags As Integer
        ''' <summary>The scan requested covers the subfolders too.</summary>
        ScanSubfolders = 2
    End Enum
End Namespace
